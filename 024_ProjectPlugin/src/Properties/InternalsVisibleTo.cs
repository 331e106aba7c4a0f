using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ProjectPlugin.Tests")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("PWRevitIntegr.Tests")]
