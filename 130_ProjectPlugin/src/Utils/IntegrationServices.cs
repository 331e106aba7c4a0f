/*
 * Exposes static entry points that the host integration calls. They check whether a file path is
 * one of the current document's project attachments and open it, reload all links of the current
 * project item, and forward Revit startup and shutdown to one RevitApplication instance. They also
 * add the plugin's ribbon buttons with key tips and find the process's main MDI frame window.
 * IsProjectLink and OpenLink share GetAttachment for path lookups. CanReloadLinks and
 * DoReloadLinks both resolve the active document's project item and defer to
 * ReloadAllAttachmentCommandPwdiHandler.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using PwdiProjectPresentation;
using PwdiProjectPresentation.CommandHandlers;
using System.Linq;
using Document = Autodesk.Revit.DB.Document;
using ProjectPlugin.ProjectCmdHandlers;
using PwdiProject;

using System.Diagnostics;
using System.IO;
using PwdiProjectPresentation.Identity;

namespace ProjectPlugin.Utils
{
    public static class IntegrationServices
    {
        /// <summary>
        /// Returns the first attachment of the document's project item whose mapped path equals
        /// path, or null. Only items whose parent folder has the Documents role are searched. Both
        /// paths go through Path.GetFullPath and are compared case-insensitively, so
        /// C:\Links\..\Links\A.rvt matches a mapped c:\links\a.rvt.
        /// </summary>
        private static Attachment GetAttachment(Document doc, string path)
        {
            using (new ScopesLogger())
            {
                if (RevitUtils.GetProjectItem(doc, true, true, false) is ProjectItem pi && pi.ParentFolder.FolderRole == FolderRole.Documents)
                {
                    var filePath = Path.GetFullPath(path);
                    // Attachments without a project item have no mapped path and are skipped.
                    foreach (var att in pi.Attachments.Where(att => att.ProjectItem != null))
                    {
                        var mappedPath = Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, false, out bool _, false);
                        if (null != mappedPath && string.Compare(Path.GetFullPath(mappedPath), filePath, true) == 0)
                            return att;
                    }
                }
                
                return null;
            }
        }
        public static bool IsProjectLink(Document doc, String path)
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                return null != GetAttachment(doc, path);
            }
        }
        public static bool OpenLink(Document doc, String path, bool eventContext)
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                var attachment = GetAttachment(doc, path);
                if (null != attachment)
                {
                    // An item with a non-empty Version is opened as an existing copy. The result
                    // is whatever the open handler's WillStart returns, or false when the path
                    // matches no attachment.
                    var openExisting = !String.IsNullOrEmpty(attachment.ProjectItem.Version);
                    return new OpenAttachmentCommandPwdiHandler(openExisting, false, eventContext).WillStart(attachment);
                }
            }
            return false;
        }
        
        public static bool SilentDocumentOpen { get; set; } = false;
        /// <summary>
        /// True only when there is an active document with a resolvable project item and the
        /// reload-all handler's CanExecute returns true; a null result counts as false.
        /// </summary>
        public static bool CanReloadLinks
        {
            get
            {
                if (Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.Document == null)
                    return false;
                ProjectItem pi = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (null == pi)
                    return false;
                bool? canExecute = new ReloadAllAttachmentCommandPwdiHandler().CanExecute(pi);
                return canExecute.GetValueOrDefault() && canExecute.HasValue;
            }
        }

        /// <summary>
        /// Goes straight to the handler's Ended, skipping WillStart, and returns silently when the
        /// active document has no project item.
        /// </summary>
        public static void DoReloadLinks()
        {
            ProjectItem pi = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
            if (null == pi)
                return;
            new ReloadAllAttachmentCommandPwdiHandler().Ended(pi);
        }

        /// <summary>
        /// One instance receives both the OnStartup and the OnShutdown calls.
        /// </summary>
        private static RevitApplication _app = new RevitApplication();
        public static Result OnStartup(UIControlledApplication application)
        {
            return _app.OnStartup(application);
        }
        public static Result OnShutdown(UIControlledApplication application)
        {
            return _app.OnShutdown(application);
        }

        /// <summary>
        /// Adds the Project, attributes-to-document and Issues buttons to the Revit panel, then
        /// finds the matching panel in the ribbon tab to give them key tips P, A and S.
        /// </summary>
        public static void AddRibbonItems(RibbonTab bentleyRibbon, Autodesk.Revit.UI.RibbonPanel integrationPanel)
        {
            Autodesk.Revit.UI.RibbonPanel ribbonPanel = integrationPanel;
            string assLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            // Images are loaded as WPF pack resources of this assembly; an assembly file named
            // ProjectPlugin.dll gives the component segment ProjectPlugin;component/.
            string packUri = String.Format("pack://application:,,,/{0};component/",
                             Path.GetFileNameWithoutExtension(assLocation));

            // Revit resolves the command class named by the string in this assembly when the
            // button is pressed; only the Project button gets an availability class.
            PushButtonData pbDataProject = new PushButtonData(LocalizedStrings.Project, LocalizedStrings.Project, assLocation,
                "ProjectPlugin.PwdiProjectBrowserCommand")
            {
                AvailabilityClassName = "ProjectPlugin.PwdiProjectBrowserCommandAvailability",
                LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/project_32.png")),
                Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/project_16.png")),
                ToolTip = LocalizedStrings.Application_InitialiseUi_Open_project_window
            };
            var projectButton = ribbonPanel.AddItem(pbDataProject);

            PushButtonData pbDataAUD = new PushButtonData(LocalizedStrings.Application_InitialiseUi_, LocalizedStrings.Application_InitialiseUi_, assLocation,
                "ProjectPlugin.AttrToDocumentCommand")
            {
                LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/attrtodocument_32.png")),
                Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/attrtodocument_16.png")),
                ToolTip = LocalizedStrings.Application_InitialiseUi_Updates_current_document_attributes
            };
            var AttrToDocumentButton = ribbonPanel.AddItem(pbDataAUD);
            
            ribbonPanel.AddSeparator();

            var pbDataIssuesResolution = new PushButtonData(LocalizedStrings.Application_InitialiseUi_Issues, LocalizedStrings.Application_InitialiseUi_Issues, assLocation,
                "ProjectPlugin.IrsCommand")
            {
                LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/issues_32.png")),
                Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(packUri + "Images/issues_16.png")),
                ToolTip = LocalizedStrings.Application_InitialiseUi_Issues_Resolution_Service
            };
            var issuessolutionButton = ribbonPanel.AddItem(pbDataIssuesResolution);

            ribbonPanel.AddSeparator();
            
            // The Revit panel is matched to its Autodesk.Windows counterpart by a title equal to
            // the panel name, and buttons are matched by their text. The localized button texts
            // must stay distinct for each button to get its own key tip, and the loop stops after
            // the first matching panel.
            foreach (Autodesk.Windows.RibbonPanel panel in bentleyRibbon.Panels)
            {
                if (string.Equals(panel.Source.Title, ribbonPanel.Name))
                {
                    foreach (Autodesk.Windows.RibbonItem item in panel.Source.Items)
                    {
                        if (string.Equals(item.Text, LocalizedStrings.Project)) item.KeyTip = "P";
                        if (string.Equals(item.Text, LocalizedStrings.Application_InitialiseUi_)) item.KeyTip = "A";
                        if (string.Equals(item.Text, LocalizedStrings.Application_InitialiseUi_Issues)) item.KeyTip = "S";
                    }
                    break;
                }
            }
        }

        public static IBasicIntegrationServices Basic { get; set; }

        /// <summary>
        /// Returns the first window from the enumeration rooted at IntPtr.Zero that belongs to this
        /// process, has a class name starting with Afx and has a child whose class name starts with
        /// MDI. Returns IntPtr.Zero when no window qualifies.
        /// </summary>
        public static IntPtr FindMainAfxWindow()
        {
            var currentProcessId = Process.GetCurrentProcess().Id;
            foreach (var child in Win32.GetChildWindows(IntPtr.Zero))
            {
                Win32.GetWindowThreadProcessId(child, out var pid);
                // The window's process id comes back as a pointer-sized value, so it is widened to
                // 64 bits before comparing with the current id.
                if (pid.ToInt64() != currentProcessId)
                    continue;
                if (!Win32.GetClassName(child).StartsWith("Afx"))
                    continue;
                var grandChildren = Win32.GetChildWindows(child);
                if (!grandChildren.Any(h => Win32.GetClassName(h).StartsWith("MDI")))
                    continue;
                return child;
            }
            return IntPtr.Zero;
        }
    }
}
