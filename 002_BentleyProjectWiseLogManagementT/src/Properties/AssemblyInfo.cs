using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Bentley.ProjectWise.LogManagementTool.Tests")]
