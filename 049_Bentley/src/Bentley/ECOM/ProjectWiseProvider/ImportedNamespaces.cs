// Namespaces that the provider's files import and from which the built code uses no type; declared here so that
// the imports stand (the framework stand-ins hold only the types that are called).
namespace Bentley.ECOM.PWProvider.Common { }
namespace Bentley.Collections.Iteration { }
namespace Bentley.EC.AbstractUI { }
namespace Bentley.EC.Persistence.Parameters { }
namespace Bentley.EC.Persistence.Parsing { }
namespace Bentley.EC.Presentation.CodedValue { }
namespace Bentley.EC.Presentation.CodedValueSets { }
namespace Bentley.EC.Presentation.Databinding { }
namespace Bentley.EC.Presentation.EditorView { }
namespace Bentley.EC.Presentation.Filtering { }
namespace Bentley.EC.Presentation.ResultSet { }
namespace Bentley.EC.Presentation.SourceSpecification { }
namespace Bentley.EC.Presentation.Tree { }
namespace Bentley.EC.Presentation.WebLinks { }
namespace Bentley.ECObjects.IO { }
namespace Bentley.ECObjects.Instance.Value { }
namespace Bentley.ECObjects.Schema.Class { }
namespace Bentley.ECObjects.Schema.System { }
namespace Bentley.ECSystem.Databinding { }
namespace Bentley.ECSystem.Identity { }
namespace Bentley.ECSystem.Searching { }
namespace Bentley.ECSystem.UI { }
namespace Bentley.ECSystem.UI.Components { }
