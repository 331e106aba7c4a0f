/*
 * Opens a cloud-hosted Revit model from a "visual path|project GUID|model GUID" string and saves a
 * local copy of it. SaveDocumentLocally first calls OpenDocument. It then runs Revit's Save As
 * with a file dialog hook that is given the destination path, with classic integration switched
 * off. After saving, it closes the copy by posting Revit's Close command. While this runs, a
 * dialog handler answers the unsynced-changes prompt with OK, and it is unsubscribed in every exit
 * path.
 */
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using System;
using static ProjectWise.Integrations.Common.Utils.Win32;

namespace ProjectPlugin.Cloud
{
    public static class CloudDocCommands
    {

        public static bool OpenDocument(string cloudPath)
        {
            using (new ScopesLogger())
            {
                // Missing GUID tokens leave Guid.Empty, and a malformed GUID throws from the
                // CloudDocId constructor.
                var id = new CloudDocId(cloudPath);
                var cloudGuid = Autodesk.Revit.DB.ModelPathUtils.ConvertCloudGUIDsToCloudPath(id.ProjectGuid, id.ModelGuid);
                // Success is judged only by Revit returning a document.
                var doc = Application.Instance.UIApp.OpenAndActivateDocument(cloudGuid, new Autodesk.Revit.DB.OpenOptions(), false);
                return doc != null;
            }
        }

        public static bool SaveDocumentLocally(string cloudPath, string destinationPath)
        {
            using (new ScopesLogger())
            {
                if (!OpenDocument(cloudPath))
                    return false;

                var doc = Application.Instance.UIApp.ActiveUIDocument;

                // Subscribed before SaveAs so the unsynced-changes prompt it raises is answered
                // without user input; the finally block removes it even when an exception returns
                // false.
                Application.Instance.DialogBoxShowing += Instance_DialogBoxShowing;

                try
                {
                    // The hook is given destinationPath as the file name to pick in the Save As
                    // dialog; it stays active only inside the using block.
                    var hook = new FileOpenHook(true, false) { FileNameToSelect = destinationPath };
                    using (new WinHooks(hook))
                    {

                        using (new ClassicIntegration.Disable())
                        {
                            doc.SaveAs();
                        }

                    }

                    // After SaveAs the active document is the local copy, matched by a
                    // case-insensitive path compare. It is closed by sending WM_COMMAND (0x0111)
                    // with the Close command id to the main window.
                    while (Application.Instance.UIApp.ActiveUIDocument != null &&
                        string.Compare(Application.Instance.UIApp.ActiveUIDocument.Document.PathName, destinationPath, true) == 0)
                    {

                        // Close doc
                        var docBeforeClose = Application.Instance.UIApp.ActiveUIDocument.Document;
                        Autodesk.Revit.UI.RevitCommandId commandById = Autodesk.Revit.UI.RevitCommandId.LookupPostableCommandId(Autodesk.Revit.UI.PostableCommand.Close);
                        SendMessage(Application.MainWindow, 0x0111, new IntPtr(commandById.Id), IntPtr.Zero);

                        var activeAfterClose = Application.Instance.UIApp.ActiveUIDocument;
                        // If the same document is still active after the close command, the loop
                        // stops rather than spinning forever.
                        if (activeAfterClose != null && activeAfterClose.Document.Equals(docBeforeClose))
                            break;

                    }
                }
                catch
                {
                    // Any failure during save or close reports false.
                    return false;
                }
                finally
                {
                    Application.Instance.DialogBoxShowing -= Instance_DialogBoxShowing;
                }

                return true;

            }
        }

        private static void Instance_DialogBoxShowing(object sender, Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs e)
        {
            // Only this dialog id is overridden; every other dialog passes through unchanged.
            if (e.DialogId == "TaskDialog_Unsynced_Changes")
                e.OverrideResult((int)Autodesk.Revit.UI.TaskDialogResult.Ok);
        }

    }
}
