using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ConnectProjectsIntegration.Ui.Tests")]
