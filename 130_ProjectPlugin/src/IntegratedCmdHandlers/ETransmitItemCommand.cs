/*
 * Runs the eTransmit external command for one project item, writing into a project folder that the
 * user picks. Execute first checks, in order, that no Revit model is open, that the project still
 * exists and that the item's location can be resolved for its repository type. It then shows a
 * folder browser, creates the output folder and runs the command while an ETransmitHook is
 * installed. CanExecute requires an item with a document and repository, which Execute relies on.
 */
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using ProjectPlugin.Cloud;
using ProjectPlugin.RevitServer;
using ProjectPlugin.Utils;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Browsers;
using ZalteRenPresentation.Messages;
using Ump = ZalteRenPresentation.Messages.Ump;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class ETransmitItemCommand : ObservableCommand
    {
        private readonly ProjectItem _item;

        public ETransmitItemCommand(ProjectItem item)
        {
            _item = item;
        }

        /// <summary>
        /// Each failed check shows an error and returns; the scope logger is disposed in the
        /// finally block on every path.
        /// </summary>
        public override void Execute(object parameter)
        {
            var scopesWatcher = new ScopesLogger();
            try
            {
                if (Application.Instance.UIApp.Application.Documents.Size > 0)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ETransmitRequiresAllRevitModelsClosed, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // A local path is required only for items that are neither A360 nor Revit Server.
                // Those two kinds are checked next, by sign-in and by server model info
                // respectively.
                if (_item.Document.Repository.RepositoryType != RepositoryType.A360Web &&
                    !_item.IsRevitServerItem() &&
                    string.IsNullOrEmpty(_item.GetLocalPath()))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path, _item.Name),
                        LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                if (_item.Document.Repository.RepositoryType == RepositoryType.A360Web && string.IsNullOrEmpty(Application.Instance.UIApp.Application.LoginUserId))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.YouShouldBeSignedInToOpen, LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                if (_item.IsRevitServerItem() && null == Application.Instance.RevitServer.GetModelInfo(_item.Document.RepositoryId))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path, _item.Name),
                        LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // The selected item is later cast to ProjectFolder, so an accepted dialog is
                // expected to return a folder.
                var browser = new ProjectItemsBrowser
                {
                    Title = LocalizedStrings.ETransmitItemCommand_Execute_Select_eTransmit_destination,
                    BrowserVm = new BrowserVm
                    {
                        Project = Application.Instance.ProjectDocument.Project,
                        AllowedFolderRoles = new List<FolderRole>
                        {
                            FolderRole.Published,
                            FolderRole.Adoption
                        }
                    }
                };
                var dialogResult = browser.ShowDialog();
                // ShowDialog returns a nullable bool, and comparing it with true treats both false
                // and null as a cancel.
                if (true == dialogResult)
                {
                    var sourceFolder = (ProjectFolder)browser.SelectedItem;
                    var outFolder = sourceFolder.GetLocalPath();

                    if (string.IsNullOrEmpty(outFolder))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                            MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // Any failure while creating the directory is reported as an unresolved
                    // publish folder.
                    try
                    {
                        if (!System.IO.Directory.Exists(outFolder))
                            System.IO.Directory.CreateDirectory(outFolder);
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_publish_folder_path, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                            MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.eTransmit);
                    // The accessor stays null for non-A360 items. For A360 items it is built under
                    // a wait cursor and the command-state scope, then checked with IsValid.
                    IDocumentAccessor da = null;
                    if (_item.Document.Repository.RepositoryType == RepositoryType.A360Web)
                    {
                        using(new WaitCursor())
                        using (new InCommandState(Application.Instance.ProjectViewModel))
                        {
                            da = new A360DocumentAccessor(_item);
                        }
                        if (!da.IsValid)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ETransmitItemCommand_Execute_Failed_to_resolve_project_item_path,
                                LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                    }
                    // WinHooks keeps the ETransmitHook, which holds the destination folder, item
                    // and accessor, installed only while executeExternalCommand runs.
                    using (new WinHooks(new ETransmitHook(sourceFolder, _item, da)))
                        UIFrameworkServices.ExternalCommandHelper.executeExternalCommand("CustomCtrl_%CustomCtrl_%Add-Ins%eTransmit%eTransmit");
                }
            }
            finally
            {
                (scopesWatcher as System.IDisposable).Dispose();
            }
        }

        /// <summary>
        /// The item and command availability are checked before the document chain, and the
        /// &amp;&amp; order stops at the first null.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return null != _item &&
                   UIFrameworkServices.ExternalCommandHelper.CanExecute("CustomCtrl_%CustomCtrl_%Add-Ins%eTransmit%eTransmit") &&
                   null != _item.Document && null != _item.Document.Repository;
        }
    }
}
