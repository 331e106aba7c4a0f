/*
 * Shared steps for linking a project item into the active Revit model through a built-in Revit
 * command. Execute records feature usage and, if the item is not the active version, switches to
 * it under a project lock and reloads the affected links. It then resolves the item's mapped local
 * path and requires the active document to be an item in a working-location folder. Finally it
 * installs the subclass's hook, lets the subclass prepare, and invokes the command named by
 * RevitCommandId with classic integration disabled. GetItemPath also gives the subclasses' hooks
 * the file name for the dialog.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using ProjectPlugin.Utils.Dms.Provider;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using UIFrameworkServices;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public abstract class AttachLinkCommandBase : ObservableCommand
    {
        /// <summary>
        /// Execute may replace this with the item instance that has just been made the active
        /// version.
        /// </summary>
        protected ProjectItem ProjectItem;
        /// <summary>
        /// Set by subclass constructors, and used by both CanExecute and Execute to name the Revit
        /// command.
        /// </summary>
        protected string RevitCommandId;

        protected AttachLinkCommandBase(ProjectItem projectItem)
        {
            ProjectItem = projectItem;
        }

        /// <summary>
        /// Returns "" after a stop message when the item has no local path, the path has no
        /// extension, or the parent folder is not mapped to a local folder. Otherwise it returns
        /// GetMappedPath's result, which is still returned, after a message, when it is empty.
        /// </summary>
        protected string GetItemPath(bool errorsVisibleForUser = false)
        {
            var path = ProjectItem.GetLocalPath(true);
            if (string.IsNullOrEmpty(path))
            {
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Cannot_resolve_document_path, ProjectItem.Name),
                    LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Stop);
                return "";
            }

            if (string.IsNullOrEmpty(Path.GetExtension(path)))
            {
                Ump.Provider.MsgBox(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Incorrect_document_type,
                LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Stop);
                return "";
            }

            if (!ProjectItem.ParentFolder.UsesMappedLocalFolder || string.IsNullOrEmpty(ProjectItem.ParentFolder.MappedLocalFolder))
            {
                Ump.Provider.MsgBox(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Project_item_is_not_mapped_to_local_folder,
                LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Stop);
                return "";
            }

            bool isFolderMapped;
            string mappedPath = Application.Instance.ProjectDocument.GetMappedPath(ProjectItem, true, out isFolderMapped, errorsVisibleForUser);

            if (string.IsNullOrEmpty(mappedPath))
                Ump.Provider.MsgBox(
                    LocalizedStrings.AttachLinkCommandBase_GetItemPath_Cannot_map_local_folder,
                    LocalizedStrings.AttachLinkCommandBase_GetItemPath_Attach_Reference, MessageBoxButton.OK, MessageBoxImage.Stop);
            return mappedPath;
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                if (ProjectItem.IsPwMapped)
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.LinkFromProjectWise);
                if (ProjectItem.IsProjectShareMapped)
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.LinkFromShare);

                var versionAttachments = new List<Attachment>();

                // An inactive version must be allowed to switch, and if it is used by more than
                // one open document the user must confirm first.
                if (!ProjectItem.IsActive)
                {
                    if (!ProjectItem.CanSwitchVersion(Application.Instance.ProjectViewModel.LinkReloader))
                        return;
                    if (Application.Instance.ProjectViewModel.LinkReloader.GetUsagesInActiveDocumentsCount(ProjectItem) > 1)
                    {
                        if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.References0LinkedToMoreThanOneOpened, ProjectItem.Name),
                                LocalizedStrings.Confirmation, MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                            MessageBoxResult.No)
                        {
                            return;
                        }
                    }

                    using (var pl = new ProjectLocker(Application.Instance.ProjectDocument))
                    {
                        // The item is looked up again by Id in the locked project, and
                        // SetAsActiveVersionWithSwitch fills versionAttachments. A false result
                        // stops the command before any link is made.
                        var newVersion = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(
                        pi => pi.Id == ProjectItem.Id);

                        if (!Application.Instance.ProjectDocument.SetAsActiveVersionWithSwitch(newVersion, out versionAttachments, true))
                            return;

                        ProjectItem = newVersion;
                        pl.NeedUpdate = true;
                       
                        // Links touched by the version switch are reloaded, and then each distinct
                        // master item, the item itself and its folder are refreshed in the view.
                        if (versionAttachments.Any())
                            Application.Instance.ProjectViewModel.LinkReloader.ReloadLinks(versionAttachments.ToList());

                        versionAttachments.Select(a => a.MasterObject).Distinct().ToList().ForEach(m => Application.Instance.ProjectViewModel.Update(m as ProjectItem));
                        Application.Instance.ProjectViewModel.Update(ProjectItem);
                        Application.Instance.ProjectViewModel.Update(ProjectItem.ParentFolder);
                    }
                }

                // The path is checked here with errors visible. GetHook calls GetItemPath again
                // with the default flag.
                var path = GetItemPath(true);
                if (string.IsNullOrEmpty(path))
                    return;

                var activeItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false,
                                                           false, false);
                // Links can be created only into a model that is itself a project item in a
                // working-location folder.
                if (activeItem == null || activeItem.ParentFolder.FolderRole != FolderRole.WorkingLocation)
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.
                            AttachLinkCommandBase_Execute_The_revit_model_from_working_location_should_be_opened_to_create_the_link,
                        LocalizedStrings.AttachLinkCommandBase_Execute_Create_Link, MessageBoxButton.OK,
                        MessageBoxImage.Stop);
                    return;
                }
                
                // The hook is active only while the Revit command runs, and
                // PrepareForCommandExecution runs after the hook is installed but before the
                // command is invoked.
                using (new WinHooks(GetHook()))
                {
                    PrepareForCommandExecution();
                    using (new ClassicIntegration.Disable())
                    {
                        CommandHandlerService.invokeCommandHandler(RevitCommandId);
                    }
                }
            }
        }

        protected abstract IHook GetHook();


        /// <summary>
        /// This checks an item, an active view, a parent folder with a mapped local folder, and
        /// whether Revit allows the command to run.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            if (null == ProjectItem)
                return false;

            if (Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.ActiveView == null)
                return false;

            if (ProjectItem.ParentFolder == null || string.IsNullOrEmpty(ProjectItem.ParentFolder.MappedLocalFolder))
                return false;

            if (!CommandHandlerService.canExecute(RevitCommandId))
                return false;

            return true;
        }

        /// <summary>
        /// By default nothing is prepared.
        /// </summary>
        protected virtual void PrepareForCommandExecution()
        {}
    }
}
