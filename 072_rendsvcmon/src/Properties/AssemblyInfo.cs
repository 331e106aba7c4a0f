using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("rendsvcmon.Tests")]
