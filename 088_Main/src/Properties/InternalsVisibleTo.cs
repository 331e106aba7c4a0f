using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ConnectProjectsIntegration.Main.Tests")]
// the DMS client example host plays the native half of the assembly, which created these classes
[assembly: InternalsVisibleTo("DmsClientHost")]
