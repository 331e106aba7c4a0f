/*
 * Adjusts a compare dialog once it appears: the labels named Label_2 and Label_10, when they hold
 * string content, get that text replaced by PwPathUtils.GetVisualDirPath, and then WinHook.UnHook
 * is called.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class CompareHook : WpfHookBase
    {
        public override void ProcessWfpWindow(System.Windows.Window window)
        {
            var fname1Label = VisualTreeUtils.GetControlChild<System.Windows.Controls.Label>(window, "Label_2");
            if (fname1Label != null && fname1Label.Content is string)
            {
                fname1Label.Content = PwPathUtils.GetVisualDirPath((string)fname1Label.Content);
            }
            var fname2Label = VisualTreeUtils.GetControlChild<System.Windows.Controls.Label>(window, "Label_10");
            if (fname2Label != null && fname2Label.Content is string)
            {
                fname2Label.Content = PwPathUtils.GetVisualDirPath((string)fname2Label.Content);
            }

            // Runs after both label checks, matched or not, so the unhook happens even when
            // neither label is found.
            WinHook.UnHook();
        }
    }
}
