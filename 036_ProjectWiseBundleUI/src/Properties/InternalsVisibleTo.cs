using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ProjectWiseBundleUI.Tests")]
