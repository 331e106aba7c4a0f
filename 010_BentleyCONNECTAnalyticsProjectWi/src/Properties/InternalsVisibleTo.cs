using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.Tests")]
