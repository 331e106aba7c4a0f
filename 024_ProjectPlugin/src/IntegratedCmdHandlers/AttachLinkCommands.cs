/*
 * Links a project item's file into the active Revit model by running a built-in Revit command and
 * filling in that command's file dialog through a window hook. AttachLinkCommandBase.Execute
 * records feature usage and, for an inactive item, switches to its active version under a project
 * lock and reloads the affected links. It then checks the local mapped path and requires the
 * active model to be a project item from a Local-role folder. After that it installs the hook from
 * GetHook, runs PrepareForCommandExecution and invokes the command by RevitCommandId. The hooks
 * find the target dialog by a control id, fill in file type and path, and confirm it, some after
 * the plugin's own options dialog. Each subclass supplies a command id, a hook and its supported
 * extensions.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using ProjectWise.Integrations.Common.UI;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using ProjectPlugin.Utils;
using static ProjectPlugin.Utils.ClassicIntegration;
using Path = System.IO.Path;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Subclasses must set RevitCommandId in their constructor; CanExecute and Execute both pass it
    /// to the Revit command handler service.
    /// </summary>
    internal abstract class AttachLinkCommandBase : ObservableCommand
    {
        protected ProjectItem ProjectItem;
        protected string RevitCommandId;

        protected abstract IHook GetHook();

        protected AttachLinkCommandBase(ProjectItem projectItem)
        {
            ProjectItem = projectItem;
        }

        /// <summary>
        /// Returns the item's mapped local path, or "" after showing a message when the item has no
        /// local path, the path has no extension, or the parent folder is not mapped to a local
        /// folder.
        /// </summary>
        protected String GetItemPath(bool errorsVisibleForUser = false)
        {
            string filePath = ProjectItem.GetLocalPath(true);
            if (String.IsNullOrEmpty(filePath))
            {
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Cannot_resolve_document_path, ((NamedObject)ProjectItem).Name), LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference
                ,MessageBoxButton.OK, MessageBoxImage.Hand);
                return "";
            }

            if (String.IsNullOrEmpty(Path.GetExtension(filePath)))
            {
                Ump.Provider.MsgBox(
                  LocalizedStrings.AttachLinkCommandBase_GetItemPath_Incorrect_document_type, LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Hand);
                return "";
            }
            if (!ProjectItem.ParentFolder.UsesMappedLocalFolder || String.IsNullOrEmpty(ProjectItem.ParentFolder.MappedLocalFolder))
            {
                Ump.Provider.MsgBox(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Project_item_is_not_mapped_to_local_folder, LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference
                       , MessageBoxButton.OK, MessageBoxImage.Hand);
                return "";
            }

            // The earlier checks only test the item's own local path; the path actually returned
            // comes from the project document's mapping.
            var result = Application.Instance.ProjectDocument.GetMappedPath(ProjectItem, true, out _, errorsVisibleForUser);
            if (String.IsNullOrEmpty(result))
            {
                Ump.Provider.MsgBox(LocalizedStrings.AttachCadCommand_GetItemPath_Cannot_resolve_document_mapped_path, LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Hand);
            }

            return result;
        }

        /// <summary>
        /// GetItemPath runs once here with user-visible errors, and again without them when GetHook
        /// builds the hook inside the WinHooks scope.
        /// </summary>
        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                if (ProjectItem.IsPwMapped )
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.LinkFromProjectWise);
                }
                else if (ProjectItem.IsProjectShareMapped)
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.LinkFromShare);
                }

                List<Attachment> attachments = new List<Attachment>();
                // An inactive item is first made the active version; when more than one open
                // document uses it, the user must confirm, and No aborts.
                if (!ProjectItem.IsActive)
                {
                    if (!ProjectItem.CanSwitchVersion(Application.Instance.ProjectViewModel.LinkReloader))
                        return;
                    if (Application.Instance.ProjectViewModel.LinkReloader.GetUsagesInActiveDocumentsCount(ProjectItem) > 1 && Ump.Provider.MsgBox(
                        string.Format(LocalizedStrings.References0LinkedToMoreThanOneOpened, ((NamedObject)ProjectItem).Name),
                        LocalizedStrings.Confirmation, MessageBoxButton.YesNo) == MessageBoxResult.No)
                        return;
                    using (var locker = new ProjectLocker(Application.Instance.ProjectDocument))
                    {
                        // Re-fetches the item by Id from the project flat list so the version
                        // switch works on the locked project's instance; ProjectItem then points
                        // to that instance.
                        var curItem = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(
                        pi => (pi).Id == (ProjectItem).Id);

                        if (!Application.Instance.ProjectDocument.SetAsActiveVersionWithSwitch(curItem, out attachments))
                            return;
                        ProjectItem = curItem;
                        locker.NeedUpdate = true;

                        // Links hit by the switch are reloaded, then every distinct master item of
                        // those attachments, the item and its folder are refreshed in the view.
                        if (attachments.Any())
                            Application.Instance.ProjectViewModel.LinkReloader.ReloadLinks(attachments.ToList());

                        (from a in attachments select ((Attachment)a).MasterObject).Distinct().ToList().ForEach(m =>
                        Application.Instance.ProjectViewModel.Update((m as ProjectItem)));
                        Application.Instance.ProjectViewModel.Update(ProjectItem);
                        Application.Instance.ProjectViewModel.Update(ProjectItem.ParentFolder);
                    }
                }

                if (string.IsNullOrEmpty(GetItemPath(true))) return;

                var activeItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false);
                // Linking needs an active model that is itself a project item from a Local-role
                // folder; otherwise the command stops with a message.
                if (activeItem == null || activeItem.ParentFolder.FolderRole != FolderRole.Local)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.AttachLinkCommandBase_Execute_The_revit_model_from_working_location_should_be_opened_to_create_the_link
                     , LocalizedStrings.AttachLinkCommandBase_Execute_Create_Link, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                // The hook stays installed only while the Revit command runs; the Disable scope
                // wraps the invocation itself.
                using (new WinHooks(GetHook()))
                {
                    PrepareForCommandExecution();
                    using (new Disable())
                    {
                        UIFrameworkServices.CommandHandlerService.invokeCommandHandler(RevitCommandId);
                    }
                }
            }
        }

        /// <summary>
        /// Enabled only for an item whose parent folder has a mapped local folder, with an active
        /// view, and when Revit reports the command as executable.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            if (ProjectItem == null)
                return false;
            if (Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.ActiveView == null)
                return false;
            if (ProjectItem.ParentFolder == null || string.IsNullOrEmpty(ProjectItem.ParentFolder.MappedLocalFolder))
                return false;

            if (!UIFrameworkServices.CommandHandlerService.canExecute(RevitCommandId))
                return false;

            return true;
        }

        /// <summary>
        /// Hook point run just before the Revit command; empty by default.
        /// </summary>
        protected virtual void PrepareForCommandExecution()
        {
        }
    }

    /// <summary>
    /// Base for dialog hooks. The constants are dialog control ids passed to GetDlgItem; a window
    /// counts as the target when the control exists. Both positioning ids equal 13016, so the RVT
    /// and point cloud hooks match the same control id.
    /// </summary>
    internal abstract class AttachHookBase : WndProcHook, IHook
    {
        protected const int FileHookHandler_ComboBox = 13006;
        protected const int FileHookHandler_ExtComboBox = 13002;
        protected const int FileOpenHookHandler_WorkSet_All = 3193;
        protected const int FileOpenHookHandler_WorkSet_Specify = 3181;
        protected const int PointCloud_Positioning_ComboBox = 13016;
        protected const int CadReferenceAttachHookHandler_PlaceAtCombo = 2366;
        protected const int FileRVTRefHookHandler_Positioning_ComboBox = 13016;

        public WinHooks WinHook { get; set; }
        public string FileName { get; set; }
        public AttachReferenceVm AttachReferenceVm { get; set; }
        
        /// <summary>
        /// On the first recognized window it unhooks, sets the dialog's file type and path from
        /// FileName, then applies the subclass parameters.
        /// </summary>
        public virtual void ProcessWindow(IntPtr hwnd)
        {
            if (RecognizeWindow(hwnd))
            {
                if (WinHook != null)
                {
                    WinHook.UnHook();
                }

                Win32.SetOpenDialogFileType(hwnd, FileName);
                Win32.SetOpenDialogFilePath(hwnd, FileName);
                ApplyParameters(hwnd);
            }
        }

        /// <summary>
        /// Default action confirms the dialog by sending an OK command synchronously.
        /// </summary>
        protected virtual void ApplyParameters(IntPtr hwnd)
        {
            Win32.SendMessage(hwnd, Win32.WM_COMMAND, new IntPtr(Win32.IDOK), IntPtr.Zero);
        }
        protected abstract bool RecognizeWindow(IntPtr hwnd);
    }

    /// <summary>
    /// Hook for dialogs that need the plugin's own options dialog before the Revit dialog is
    /// confirmed.
    /// </summary>
    internal abstract class AttachHookWithOptions : AttachHookBase
    {
        protected override void ApplyParameters(IntPtr hWnd)
        {
            // Makes the Revit dialog transparent and attaches to it so NewWndProc below receives
            // its messages.
            Win32.MakeTransparent(hWnd);
            Attach(hWnd);
        }

        public override IntPtr NewWndProc(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            // When the dialog is shown, the options dialog decides: declining cancels the Revit
            // dialog; accepting sets the path again and posts OK, which queues it until this
            // message is handled.
            if (Win32.WM_SHOWWINDOW == msg)
            {
                if (!AttachOptionsDialog.SetAttachOptions(Application.MainWindow, hwnd, FileName))
                {
                    Win32.SendMessage(hwnd, Win32.WM_COMMAND, new IntPtr(Win32.IDCANCEL), IntPtr.Zero);
                }
                else
                {
                    Win32.SetOpenDialogFilePath(hwnd, FileName);
                    Win32.PostMessage(hwnd, Win32.WM_COMMAND, new IntPtr(Win32.IDOK), IntPtr.Zero);
                }
            }

            // Every message, handled or not, is still passed to the base window procedure.
            return base.NewWndProc(hwnd, msg, wParam, lParam);
        }
    }

    /// <summary>
    /// Plain file-open hook: recognizes the dialog by its file-type combo box and only confirms it.
    /// </summary>
    internal class FileOpenDlgHook : AttachHookBase
    {
        protected override bool RecognizeWindow(IntPtr hwnd)
        {
            return Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox) != IntPtr.Zero;
        }
    }

    /// <summary>
    /// Links a Revit model via ID_RVTDOC_LINK; SupportedExt and RvtExt hold the same value.
    /// </summary>
    internal class AttachRvtCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".rvt";
        public const string RvtExt = ".rvt";

        public AttachRvtCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_RVTDOC_LINK";
        }

        protected override IHook GetHook()
        {
            return new RvtHook { FileName = GetItemPath() };
        }

        public class RvtHook : AttachHookWithOptions
        {
            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, FileRVTRefHookHandler_Positioning_ComboBox) != IntPtr.Zero;
            }
        }
    }

    /// <summary>
    /// Links IFC files; SupportedExt joins the extensions into one string, while SupportedExtList
    /// keeps them separate.
    /// </summary>
    internal class AttachIfcCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".ifc.ifczip.ifcxml";
        public static readonly IReadOnlyList<string> SupportedExtList = new ReadOnlyCollection<string>(new[]{
            ".ifc", ".ifczip", ".ifcxml" }.ToList());


        public AttachIfcCommand(ProjectItem projectItem) : base(projectItem)
        {
            RevitCommandId = "ID_IFC_LINK";
        }

        protected override IHook GetHook()
        {
            return new FileOpenDlgHook { FileName = GetItemPath() };
        }

        /// <summary>
        /// Finds the MDI child window of the active view by title, e.g. view "Level 1" in document
        /// "Tower" gives "Level 1 - Tower"; window text is read up to 260 characters, and only the
        /// first MDIClient is searched.
        /// </summary>
        private IntPtr GetActiveView()
        {
            var uiDoc = Application.Instance.UIApp.ActiveUIDocument;
            if (uiDoc == null) return IntPtr.Zero;

            foreach (var winControl in Win32.GetChildWindows(Application.MainWindow))
            {
                if (Win32.GetClassName(winControl) == "MDIClient")
                {
                    var viewName = uiDoc.ActiveView.Title + " - " + ((Autodesk.Revit.DB.Document)uiDoc.Document).Title;
                    foreach (var child in Win32.GetChildWindows(winControl))
                    {
                        if (Win32.GetWindowText(child, 260) == viewName)
                        {
                            return child;
                        }
                    }
                    break;
                }
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Clicks the centre of the active view window, or the main window if no view window
        /// matches, before the IFC link command is invoked.
        /// </summary>
        protected override void PrepareForCommandExecution()
        {
            IntPtr hParent = Application.MainWindow;
            var viewHandle = GetActiveView();
            if (IntPtr.Zero != viewHandle)
            {
                hParent = viewHandle;
            }

            Win32.ClickInCenter(hParent);
        }
    }


    /// <summary>
    /// Links CAD formats (.dwg .dxf .dgn .sat .skp) via ID_FILE_CADFORMAT_LINK, using the options
    /// dialog before confirming.
    /// </summary>
    internal class AttachCadCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".dwg.dxf.dgn.sat.skp";
        public AttachCadCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_FILE_CADFORMAT_LINK";
        }

        protected override IHook GetHook()
        {
            return new CadHook { FileName = GetItemPath() };
        }

        /// <summary>
        /// The public constructor always passes true for the link flag.
        /// </summary>
        public class CadHook : AttachHookWithOptions
        {
            protected readonly bool _IsLink;
            protected CadHook(bool isLink)
            {
                _IsLink = isLink;
            }

            public CadHook() : this(true)
            {
            }

            /// <summary>
            /// Recognizes the CAD dialog by its placement combo box.
            /// </summary>
            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo) != IntPtr.Zero;
            }
        }
    }
  
    /// <summary>
    /// Loads DWF or DWFx markups via ID_MARKUPS_LOAD with the plain file-open hook, so no options
    /// dialog is shown.
    /// </summary>
    internal class AttachMarkupCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".dwfx.dwf";
        public AttachMarkupCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_MARKUPS_LOAD";
        }
        protected override IHook GetHook()
        {
            return new FileOpenDlgHook { FileName = GetItemPath() };
        }
    }

    /// <summary>
    /// Links point clouds (.rcp .rcs) via ID_POINT_CLOUD; its hook shows the options dialog before
    /// confirming.
    /// </summary>
    internal class AttachPointCloudCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".rcp.rcs";

        public AttachPointCloudCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_POINT_CLOUD";
        }

        protected override IHook GetHook()
        {
            return new PointCloudHook { FileName = GetItemPath() };
        }

        public class PointCloudHook : AttachHookWithOptions
        {
            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, PointCloud_Positioning_ComboBox) != IntPtr.Zero;
            }
        }
    }
}
