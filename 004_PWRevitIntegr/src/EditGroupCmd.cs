using System;
using System.Collections;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using System.Windows.Forms;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command that is used to edit group of elements.
    /// This is second step of group editing that bypasses notification
    /// about group editing availability if all elements belonged to group
    /// are local
    /// </summary>
    public class EditGroupCmd : CommandBase
    {
        // Could be used in several commands because it is executed
        // using reflection
        // Members from Selected element tab
        public EditGroupCmd() : base(2130, "Dialog_ElementGroup_EditGroupNew:Control_ElementGroup_EditgroupGroupEdit", "ID_EDITGROUP_GROUP_EDIT")
        { }
        // Overidden base command handling.
        // Check for group element if they are not owned by current user
        // Show warning
        public override Result Execute()
        {
            // Check if document is managed by PW first
            DocumentStorage.DsDocument pActiveManagedDoc = Utils.GetActiveDsDocument();
            if (null == pActiveManagedDoc)
            {
                DocumentStorage.Logger.WriteTrace("Current document is not managed, so command will not be integrated");
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            // Make sure that document is local
            if (DocumentStorage.DocType.LocalFile != pActiveManagedDoc.DocType)
            {
                DocumentStorage.Logger.WriteTrace("Current document is not a local copy, so command will not be integrated");
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            ElementSet pElementSet = RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Selection.Elements;
            if (null != pElementSet)
            {
                IEnumerator pEnumerator = pElementSet.GetEnumerator();
                try
                {
                    while (pEnumerator.MoveNext())
                    {
                        Element pElement = (Element)pEnumerator.Current;
                        if (typeof(Group) == pElement.GetType() &&
                            !Utils.IsElementOwnedByCurrentUser(pElement))
                        {
                            DialogResult eDlgRes = MessageBox.Show(
                                RevitPlugin.Instance.GetAppWindow(),
                                DocumentStorage.LocalizedStrings.GroupNotEditableWarning,
                                DocumentStorage.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                            if (System.Windows.Forms.DialogResult.Yes == eDlgRes)
                            {
                                // Do not execute standard Revit command
                                return Result.Succeeded;
                            }
                            DoStdCommandHandling();
                            return Result.Succeeded;
                        }
                    }
                }
                finally
                {
                    IDisposable pDisposable = pEnumerator as IDisposable;
                    if (null != pDisposable)
                    {
                        pDisposable.Dispose();
                    }
                }
            }
            // Default handling if selection set is empty
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }
}
