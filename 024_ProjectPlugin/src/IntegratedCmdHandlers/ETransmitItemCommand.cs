using System.Collections.Generic;
using System.IO;
using System.Windows;
using ProjectPlugin.Cloud;
using ProjectPlugin.Utils;
using ProjectPlugin.IntegratedCmdHandlers;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Messages;
using UIFrameworkServices;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Class for eTransmit command
    /// </summary>
    public class ETransmitItemCommand : ObservableCommand
    {

        private readonly ProjectItem _item;

        /// <summary>
        ///  ctor
        /// </summary>
        /// <param name="item"> project item to be used for eTransmit</param>
        public ETransmitItemCommand(ProjectItem item)
        {
            _item = item;
        }

        /// <summary>
        /// command execute function
        /// </summary>
        /// <param name="parameter">command parameter</param>
        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {

                if (Application.Instance.UIApp.Application.Documents.Size > 0)
                {
                    // show message that all documents should be closed
                    Ump.Provider.MsgBox(LocalizedStrings.ETransmitRequiresAllRevitModelsClosed, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // check if project is still valid
                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // check if item local path was resolved
                if ((_item.Document.Repository.RepositoryType != RepositoryType.PROJECTWISE_CLOUD)
                    && !_item.IsRevitServerItem()
                    && string.IsNullOrEmpty(_item.GetLocalPath(true)))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path, _item.Name), LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                if ((_item.Document.Repository.RepositoryType == RepositoryType.PROJECTWISE_CLOUD) &&
                    string.IsNullOrEmpty(Application.Instance.UIApp.Application.LoginUserId))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.YouShouldBeSignedInToOpen, LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                if (_item.IsRevitServerItem() && Application.Instance.RevitServer.GetModelInfo(_item.Document.RepositoryId) == null)
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path, _item.Name), LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Show a folder selection browser to select an output folder for eTransmit
                var browser = new ProjectItemsBrowser
                {
                    Title = LocalizedStrings.ETransmitItemCommand_Execute_Select_eTransmit_destination,
                    BrowserVm =
                        new BrowserVm
                        {
                            Project = Application.Instance.ProjectDocument.Project,
                            AllowedFolderRoles = new List<FolderRole>
                            {
                                FolderRole.StandardsFolder,
                                FolderRole.WorkingFolder
                            }
                        }
                };

                if (browser.ShowDialog() == true)
                {
                    var outputFolder = (ProjectFolder) browser.SelectedItem;

                    // resolve output folder path
                    var outputFolderPath = outputFolder.GetLocalPath(true);


                    if (string.IsNullOrEmpty(outputFolderPath))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // create output folder if it doesn't exist
                    try
                    {
                        if (!Directory.Exists(outputFolderPath))
                        {
                            Directory.CreateDirectory(outputFolderPath);
                        }
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_publish_folder_path, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // track command
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.eTransmit);

                    /****
                     * This may look weird for somebody that is only starting to familiarize with this command, but given its nature
                     * it will work
                     *
                     * The "base" (empty) project that you see in Revit is just a shell pointing to a related central model/A360 project.
                     *
                     * When you request an eTransmit for the A360 project, we need the original model name that you requested because it will
                     * be used to find the location inside A360 where this read-only project model is tied to.
                     *
                     * To understand more, ask the eTransmit team because they are the leads for creating the project packages, we just piggyback on the execution of said command and attempt to connect the missing items (bunch of json files)
                    */
                    IDocumentAccessor centralModelFileLocation = null;
                    if (_item.Document.Repository.RepositoryType == RepositoryType.PROJECTWISE_CLOUD)
                    {
                        using (new WaitCursor())
                        using (new InCommandState(Application.Instance.ProjectViewModel))
                        {
                            centralModelFileLocation = new A360DocumentAccessor(_item);
                        }

                        // we cannot go any further since the original model is not in the URI list
                        if (!centralModelFileLocation.IsValid)
                        {
                            Ump.Provider.MsgBox(string.Format(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path, _item.Name), LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                    }

                    // Attach a hook to Revit to detect when the eTransmit dialog is shown and implement additional behaviors.
                    using (var hook = new ETransmitHook(outputFolder, _item, centralModelFileLocation))
                    using (new WinHooks(hook))
                    {
                        // Run the standard eTransmit command (with the PW post-data hook attached)
                        ExternalCommandHelper.executeExternalCommand(ETransmitHandler.Id);

                        // During the eTransmit command execution, if the hook detected the user selected the ProjectWise option (meaning a file(s) was uploaded)
                        if (ETransmitHook.UpdateRequired)
                        {
                            using (var folderUpdated = new ProjectFolderUpdated(Application.Instance.ProjectDocument, outputFolder)
                            {
                                viewModelGetter = () => Application.Instance.ProjectViewModel
                            })
                            {
                                folderUpdated.NeedUpdate = true;
                            }
                        }
                    }
                    
                }
            }
        }

        /// <summary>
        /// Returns true if command can be executed
        /// </summary>
        /// <param name="parameter">Command parameter</param>
        /// <returns></returns>
        public override bool CanExecute(object parameter)
        {
            //check if item is set and if external command eTransmit can be executed , since it is dependent on the active view.
            return (_item != null && ExternalCommandHelper.CanExecute(ETransmitHandler.Id)) && _item.Document != null && _item.Document.Repository != null;
        }
    }



    /// <summary>
    /// Integrated eTransmit command handler
    /// </summary>
    internal class ETransmitHandler : CommandHandler
    {
        public const string Id = "CustomCtrl_%CustomCtrl_%Add-Ins%eTransmit%eTransmit";

        private WinHooks _hook;

        /// <summary>
        /// Check if ETransmit command can be executed
        /// </summary>
        /// <param name="parameter">Command parameter</param>
        /// <returns>True if command can be executed</returns>
        public override bool? WillStart(object parameter)
        {
            using (new ScopesLogger())
            {
            }

            return null;
        }

        /// <summary>
        /// Function to be called right after ETransmit command ended
        /// </summary>
        /// <param name="parameter">Command parameter</param>
        public override void Ended(object parameter)
        {
            using (new ScopesLogger())
            {
            }
        }

        /// <summary>
        /// Releases all resources.
        /// </summary>
        public override void Dispose()
        {
            if (_hook != null)
            {
                _hook.Dispose();
                _hook = null;
            }
        }
    }
}
