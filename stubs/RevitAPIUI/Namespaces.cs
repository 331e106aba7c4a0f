// Stand-in for the CAD host's UI API (RevitAPIUI): the namespaces the add-ins name.
namespace Autodesk.Revit.UI { }
namespace Autodesk.Revit.UI.Events { }
namespace Autodesk.Revit.UI.Selection { }
