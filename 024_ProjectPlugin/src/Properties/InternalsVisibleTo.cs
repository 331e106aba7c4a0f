using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ProjectPlugin.Tests")]
