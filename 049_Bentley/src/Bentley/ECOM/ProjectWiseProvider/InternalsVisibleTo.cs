// The DMS server extension (109) and the in-DMS providers (032) read the provider's localized strings and helpers.
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("DMSServerExtension")]
[assembly: InternalsVisibleTo("Bentley.ECOM.ProjectWiseProvider.OnDms")]
