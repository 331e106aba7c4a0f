using System.Runtime.CompilerServices;

// The tests import a package through the portal's own import source and callback handler (internal).
[assembly: InternalsVisibleTo("Bentley.Deliverables.WebUI.Tests")]
// The DMS client's example host does the portal page's part of an import so too: the bridge that the page calls holds
// the dialog's WPF window, which cannot be made under Mono.
[assembly: InternalsVisibleTo("DmsClientHost")]
