using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Bentley.ProjectWise.ConnectIntegration.Tests")]
