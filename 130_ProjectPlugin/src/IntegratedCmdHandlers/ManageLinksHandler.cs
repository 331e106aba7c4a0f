/*
 * Before the host's manage-links command runs, installs a window hook if the active document's
 * project item has attachments. The hook is removed when the command ends or when the handler is
 * disposed.
 */
using System;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using PwdiProject;
using PwdiProjectPresentation;
using ProjectPlugin.Utils;
using Exception = System.Exception;
using Win32 = ProjectWise.Integrations.Common.Utils.Win32;
using ProjectItem = PwdiProject.ProjectItem;
using ScopesLogger = PwdiProjectPresentation.ScopesLogger;
using Attachment = PwdiProject.Attachment;
using NamedObject = PwdiProject.NamedObject;
using NamedWithAttachments = PwdiProject.NamedWithAttachments;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class ManageLinksHandler : CommandHandler
    {
        public override bool? WillStart(object parameter)
        {
            using (new ScopesLogger())
            {
                var item = this.Application.UIApp.ActiveUIDocument.Document.GetProjectItem(false, false, false);
                // Returns null on every path, as the base class does. Without a project item no
                // hook is installed.
                if (null == item) return null;

                // Update project folder
                ProjectPlugin.Application.Instance.ProjectDocument.Reload(true);
                // The item is read again after the reload, so the attachment check below uses the
                // reloaded project data.
                item = this.Application.UIApp.ActiveUIDocument.Document.GetProjectItem(false, false, false);
                
                // Install hook to intercept the Manage Links dlg open request
                if (null != item &&
                    item.Attachments != null &&
                    item.Attachments.Any())
                {
                    _hook = new WinHooks(new ManageLinksHook());
                }
                return null;
            }
        }

        public override void Ended(object parameter)
        {
            using (new ScopesLogger())
            {
                // Ended and Dispose both release the hook and clear the field, so whichever runs
                // second finds null and does nothing.
                if (null != _hook)
                {
                    _hook.Dispose();
                    _hook = null;
                }
            }
        }

        public override void Dispose()
        {
            using (new ScopesLogger())
            {
                if (null != _hook)
                {
                    _hook.Dispose();
                    _hook = null;
                }
            }
        }

        #region Private members
        /// <summary>
        /// Non-null only between a WillStart that found attachments and the next Ended or Dispose.
        /// </summary>
        private WinHooks _hook;
        #endregion
    }
}
