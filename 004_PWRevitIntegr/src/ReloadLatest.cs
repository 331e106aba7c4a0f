using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Reload latest command from central file
    /// dropdown button
    /// </summary>
    public class ReloadLatest : CommandBase
    {
        // 1729 Could be WM_ command also
        public ReloadLatest() : base(1729, "ID_WORKSETS_RELOAD_LATEST")
        {
            RevitPlugin.Instance.ReloadRunFromSync = false;
        }
    }
}
