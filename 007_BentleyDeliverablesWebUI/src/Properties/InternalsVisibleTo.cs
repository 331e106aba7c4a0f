using System.Runtime.CompilerServices;

// The tests import a package through the portal's own import source and callback handler (internal).
[assembly: InternalsVisibleTo("Bentley.Deliverables.WebUI.Tests")]
