/*
 * Watches one tab page of the Manage Links dialog and acts only on its reload button. Before the
 * dialog handles that click, it reloads the project document. Then, for each attachment whose
 * extension belongs to this tab's list, it resolves a mapped path. For IFC attachments it also
 * finds the matching Revit link element, re-imports it from the IFC file inside a transaction, and
 * reloads the link. _linkExt, supplied by ManageLinksHook, is the only state.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using PwdiProject;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Project Browser hook to get messages from the Link manage dialog tab
    /// </summary>
    public class ManageLinksTabHook : WndProcHook, ProjectPlugin.Utils.IHook
    {
        #region Data
        protected const int ManageLinksTabHookHandler_ReloadBtn = 2204;
        protected const int ManageLinksTabHookHandler_ReloadFromBtn = 2208;
        protected const int ManageLinksTabHookHandler_UnloadBtn = 2205;
        protected const int ManageLinksTabHookHandler_ImportBtn = 2100;
        protected const int ManageLinksTabHookHandler_RemoveBtn = 2203;
        protected const int ManageLinksTabHookHandler_AddBtn = 4309;

        /// <summary>
        /// The concatenated extensions for this tab, such as ".rvt" or ".ifc.ifcZIP.ifcXML",
        /// matched by substring after both sides are lowercased.
        /// </summary>
        string _linkExt = null;
        #endregion

        #region Construction
        public ManageLinksTabHook(string ext)
        {
            _linkExt = ext;
        }
        #endregion

        #region Properties
        public ProjectPlugin.Utils.WinHooks WinHook { get; set; }
        #endregion

        #region Processing
        /// <summary>
        /// Processes Revit second level modal controls
        /// </summary>
        /// <param name="hwnd">Window handle to process</param>
        public void ProcessWindow(IntPtr hwnd)
        {
        }

        #endregion

        #region Overrides

        /// <summary>
        /// New Window procedure for hook
        /// </summary>
        /// <param name="hwnd">Window handle</param>
        /// <param name="msg">Window message</param>
        /// <param name="wParam">wParam window messge parameter</param>
        /// <param name="lParam">lParam window messge parameter</param>
        /// <returns></returns>
        public override IntPtr NewWndProc(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            switch (msg)
            {
                case (uint)Win32.WM_COMMAND:
                    {
                        // For WM_COMMAND the low word of wParam is the control id, so a click on
                        // the reload button gives 2204.
                        int code = wParam.ToInt32() & 0xffff;
                        if (ManageLinksTabHookHandler_ReloadBtn == code)
                        {
                            ProjectItem pi = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document);
                            // With no project item for the document, the code leaves the switch
                            // and goes straight to the base procedure, so the dialog's own reload
                            // still happens.
                            if (null == pi)
                                break;
                            {
                                Application.Instance.ProjectDocument.Reload(true);
                                // The item is fetched again after the reload so its attachment
                                // list reflects the reloaded project.
                                pi = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document);
                                if (null != pi && null != pi.Attachments)
                                {
                                    foreach (PwdiProject.Attachment reference in pi.Attachments
                                        .Where(att => null != att.ProjectItem && null != att.ProjectItem.Document))
                                    {
                                        // OriginalName is preferred; FileName is used only when
                                        // OriginalName yields no extension.
                                        string ext = Path.GetExtension(reference.ProjectItem.Document.OriginalName);
                                        if (String.IsNullOrEmpty(ext))
                                            ext = Path.GetExtension(reference.ProjectItem.Document.FileName);
                                        string mappedPath = "";
                                        // Example: on the ".rvt" tab an attachment "a.ifc" gives
                                        // ".ifc", which ".rvt" does not contain, so mappedPath
                                        // stays "" and the IFC step below is skipped. On the IFC
                                        // tab, ".IFC" lowercases to ".ifc" and matches.
                                        if (null != ext && _linkExt.ToLower().Contains(ext.ToLower()))
                                        {
                                            bool notNeeded = false;
                                            mappedPath = Application.Instance.ProjectDocument.GetMappedPath(reference.ProjectItem, true, out notNeeded);
                                        }
                                        // Only IFC-family extensions with a resolved path
                                        // continue; this string is checked the same way whichever
                                        // tab the hook is on.
                                        if (null != ext && "" != mappedPath && ".ifc.ifczip.ifcxml".Contains(ext.ToLower()))
                                        {
                                            PwdiProject.Project currentProject = reference.ProjectItem.ParentFolder.Project;
                                            Autodesk.Revit.DB.Document doc = Application.Instance.UIApp.ActiveUIDocument.Document;
                                            // The attachment is matched by project item Id, and
                                            // the match's Tag is read as the ElementId of the link
                                            // in the Revit document.
                                            List<PwdiProject.Attachment> docReferencesData = ReferenceUtils.GetReferencesForProject(doc, currentProject);
                                            // find the corresponding data
                                            PwdiProject.Attachment r = docReferencesData.FirstOrDefault(
                                                item => item.ProjectItem.Id == reference.ProjectItem.Id);

                                            if (null == r)
                                                continue;       // shouldn't really happen

                                            // the link wouldn't update with a plain reload
                                            Element element = doc.GetElement((ElementId)r.Tag);
                                            // Any other kind of element is left to the plain
                                            // reload.
                                            if (element is RevitLinkType)
                                            {
                                                RevitLinkType link = element as RevitLinkType;
                                                PwdiProjectBrowserCommand.ExecuteInCommandContext(delegate()
                                                {
                                                    Transaction t = new Transaction(doc, "IFCUpdate");
                                                    try
                                                    {
                                                        t.Start();
                                                        // Example: a mappedPath of "a.ifc" gives "a.ifc.rvt"
                                                        // as the second path argument.
                                                        link.UpdateFromIFC(doc, mappedPath, mappedPath + ".rvt", true);
                                                        t.Commit();
                                                    }
                                                    catch
                                                    {
                                                        // A failed update is rolled back without being
                                                        // reported. The delegate returns true either way,
                                                        // and the link reload below still runs.
                                                        t.RollBack();
                                                    }
                                                    return true;
                                                });

                                                try
                                                {
                                                    // Runs after the command-context call returns; a
                                                    // failure here is logged instead of being thrown
                                                    // into the window procedure.
                                                    link.Reload();
                                                }
                                                catch
                                                {
                                                    ((DmsApi.Interfaces.ILogger)ProjectPlugin.Utils.Dms.Provider).WriteError("Failed to reload the link");
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    break;
            }

            // The custom work above runs first, then the message reaches the base procedure and
            // the dialog.
            IntPtr ret = base.NewWndProc(hwnd, msg, wParam, lParam);

            return ret;
        }

        #endregion
    }
}
