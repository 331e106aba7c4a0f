using System.Runtime.CompilerServices;

// The tests import a package through the portal's own import source and callback handler (internal).
[assembly: InternalsVisibleTo("Bentley.Deliverables.WebUI.Tests")]
// The DMS client's example host makes the bridge that the portal's page calls as the dialog's window does (its
// constructor is internal): the window is WPF, which cannot be made under Mono.
[assembly: InternalsVisibleTo("DmsClientHost")]
