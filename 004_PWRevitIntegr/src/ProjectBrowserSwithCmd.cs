using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Project Browser command
    /// </summary>
    public class ProjectBrowserSwithCmd : CommandBase
    {
        // 32957 Could be WM_ command also
        public ProjectBrowserSwithCmd() : base(32957, "ID_VIEW_PROJECTEXPLORER") { }

        // Enforce refresh for Project browser
        public override Autodesk.Revit.UI.Result Execute()
        {
			unsafe 
			{
				DoStdCommandHandling();
				NativeModule.DelayedRefreshProjectBrowser(RevitPlugin.Instance.GetProjectBrowserHookInstaller());
				return Autodesk.Revit.UI.Result.Succeeded;
			}
        }
    }
}
