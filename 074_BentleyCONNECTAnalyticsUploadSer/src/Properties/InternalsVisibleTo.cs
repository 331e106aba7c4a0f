using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Bentley.CONNECT.Analytics.UploadService.Tests")]
