using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ConnectProjectsIntegration.Main.Tests")]
