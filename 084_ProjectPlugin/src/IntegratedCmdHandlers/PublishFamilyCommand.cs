/*
 * Publishes Revit families from the active document into a project folder. The folder may be
 * PW-mapped, project-share-mapped or only locally mapped. Execute checks the project and the
 * destination. It then either saves the open family document as an .rfa, or saves each family the
 * user picks from a project document, and passes each saved file to PublishFamily. PublishFamily
 * uploads the .rfa and any same-named .txt beside it, applies attributes and checks the PW
 * document back in. One FileOperationDialogParams is passed by ref through every call, so the
 * user's overwrite or version choice is shared across all files in one run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using DmsApi.Documents;
using DmsApi.EnumTypes;
using DmsApi.Interfaces;
using ProjectPlugin.IntegratedCmdHandlers.WizardPages.Browse;
using ProjectPlugin.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.PwMessages;
using SolriLia;
using FailureMessage = PwdiProjectPresentation.PwMessages.FailureMessage;
using ShareFile = PwdiProjectPresentation.ProjectShare.File;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command that publishes families into the folder it was built with. CanExecute needs that
    /// folder and an active Revit document.
    /// </summary>
    public class PublishFamilyCommand : ObservableCommand
    {
        /// <summary>
        /// Replaced in Execute by the project's current folder with the same Id, so it becomes null
        /// if that folder was deleted from the project.
        /// </summary>
        private ProjectFolder _projectFolder;

        public PublishFamilyCommand(ProjectFolder projectFolder)
        {
            _projectFolder = projectFolder;
        }

        /// <summary>
        /// Uploads one saved family file, plus its .txt companion, to whichever store the folder
        /// maps to. It returns false when the folder has no mapping, when the .rfa upload fails, or
        /// when the user cancels while the .txt is published. It still returns true after a failed
        /// attribute update, a failed .txt copy or a failed unlock, because those are only logged.
        /// A null createVersion lets the upload consult the dialog through dialogParams; a value is
        /// passed straight to the upload instead.
        /// </summary>
        private bool PublishFamily(string familyPath, Dictionary<string, string> attributes, ref FileOperationDialogParams dialogParams, bool? createVersion, string txtPath = null)
        {
            using (var logger = new ScopesLogger())
            {
                // A folder that is only locally mapped passes this guard but takes neither upload
                // branch. Only the .txt copy step below does anything for it.
                if (!_projectFolder.IsPwMapped && !_projectFolder.IsProjectShareMapped && !_projectFolder.IsLocallyMapped)
                {
                    return false;
                }

                // Stays empty unless the folder is PW-mapped. Only the PW branches read it, for
                // the satellite lookup and the unlock.
                var objectId = "";
                // Keeps the version-usage tracking below from firing twice in one call, since both
                // the .rfa and the .txt steps check for it.
                var wasLastFileOperationVersioning = false;
                if (_projectFolder.IsPwMapped)
                {
                    string fileObject;
                    if (!createVersion.HasValue)
                    {
                        objectId = _projectFolder.PublishFile(familyPath, out fileObject, ref dialogParams);
                    }
                    else
                    {
                        objectId = _projectFolder.PublishFile(familyPath, out fileObject, createVersion.Value);                      
                    }
                    // An empty id means the PW upload failed. Nothing else is attempted, including
                    // the unlock.
                    if (String.IsNullOrEmpty(objectId))
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_to_pw, Path.GetFileName(familyPath).ToLower()), true);
                        return false;
                    }
                    // A failure to write attributes is reported and logged with the object id, but
                    // the publish goes on.
                    try
                    {
                        attributes.AttributesToDmsDocument(objectId, _projectFolder, ((ISession)Utils.Dms.Provider).ActiveConnection.Environments);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                        ((ILogger)Utils.Dms.Provider).WriteError("Cannot apply the attributed to:" + objectId);
                    }
                }
                else if (_projectFolder.IsProjectShareMapped)
                {
                    ShareFile shareFileObject = null;
                    if (!createVersion.HasValue)
                    {
                        shareFileObject = _projectFolder.PublishFileToShare(familyPath, ref dialogParams);
                    }
                    else
                    {
                        shareFileObject = _projectFolder.PublishFileToShare(familyPath, (bool)createVersion);
                    }

                    if (shareFileObject == null)
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_,
                            Path.GetFileName(familyPath).ToLower()), true);
                        return false;
                    }
                }

                // Execute creates dialogParams with FileOperationCreateNewVersion, so this fires
                // unless an upload changed lastFileOperation to some other value.
                if (FileOperation.FileOperationCreateNewVersion == dialogParams.lastFileOperation && !wasLastFileOperationVersioning)
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                    wasLastFileOperationVersioning = true;
                }


                // The companion text file sits beside the published family under the same base
                // name. Example: D:\out\Door.rfa gives D:\out\Door.txt.
                var dir = Path.GetDirectoryName(familyPath);
                if (dir != null)
                {
                    var txtFamilyPath = Path.Combine(dir, Path.GetFileNameWithoutExtension(familyPath) + ".txt");
                    // The copy runs only when a source .txt was given, the destination has none
                    // yet, and source and destination differ. Copying a file onto itself would
                    // throw.
                    if (!string.IsNullOrEmpty(txtPath) && !File.Exists(txtFamilyPath) && !txtFamilyPath.Equals(txtPath, StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            File.Copy(txtPath, txtFamilyPath);
                        }
                        catch (Exception)
                        {
                            // A failed copy is only a warning. If no .txt ends up in the
                            // destination, the publish just goes on without one.
                            Ump.Provider.WriteWarning("Cant publish copy:" + txtPath, false);
                        }
                    }
                    // A .txt already in the destination is published even when nothing was copied.
                    if (File.Exists(txtFamilyPath))
                    {
                        if (_projectFolder.IsPwMapped)
                        {
                            // The .txt is uploaded only when it has no PW id yet or is not yet a
                            // satellite of the published family.
                            var odmaId = txtFamilyPath.GetOdmaidWithConnectionSwitch();
                            if (string.IsNullOrEmpty(odmaId) || !Utils.Dms.Provider.Satellites.Find(objectId, odmaId))
                            {
                                string fileObj;
                                String newObj;
                                if (!createVersion.HasValue)
                                {
                                    newObj = _projectFolder.PublishFile(txtFamilyPath, out fileObj, ref dialogParams);
                                }
                                else
                                {
                                    newObj = _projectFolder.PublishFile(txtFamilyPath, out fileObj, createVersion.Value);
                                }
                                // dlg was closed without any value
                                if (dialogParams.lastFileOperation == FileOperation.NoFileOperation || dialogParams.lastFileOperation == FileOperation.FileOperationCanceled)
                                {
                                    return false;
                                }

                                if (!String.IsNullOrEmpty(newObj))
                                {
                                    // Links the uploaded text document to the family document as
                                    // its satellite.
                                    Utils.Dms.Provider.Satellites.Add(objectId, newObj);
                                }
                                else
                                {
                                    Ump.Provider.WriteWarning("Cant publish:" + txtFamilyPath, false);
                                }
                            }
                        }
                        // This is a separate check from the PW one, so the .txt is sent to the
                        // share whenever the folder is share-mapped.
                        if (_projectFolder.IsProjectShareMapped)
                        {
                            ShareFile shareFileObject = null;
                            if (!createVersion.HasValue)
                            {
                                shareFileObject = _projectFolder.PublishFileToShare(txtFamilyPath, ref dialogParams);
                            }
                            else
                            {
                                shareFileObject = _projectFolder.PublishFileToShare(txtFamilyPath, (bool)createVersion);
                            }
                            if (shareFileObject == null)
                            {
                                // A failed .txt upload ends the publish only if the dialog was
                                // dismissed. Otherwise it is reported and publishing continues.
                                Ump.Provider.WriteError(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_ + Path.GetFileName(familyPath).ToLower(), true);
                                // dlg was closed without any value
                                if (dialogParams.lastFileOperation == FileOperation.NoFileOperation || dialogParams.lastFileOperation == FileOperation.FileOperationCanceled)
                                {
                                    return false;
                                }
                                Ump.Provider.WriteWarning("Cant publish:" + txtFamilyPath, false);
                            }
                        }
                        if (FileOperation.FileOperationCreateNewVersion == dialogParams.lastFileOperation && !wasLastFileOperationVersioning)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                            wasLastFileOperationVersioning = true;
                        }
                    }
                }


                // Checks the PW document back in. A failure is reported, but the method still
                // returns true.
                if (_projectFolder.IsPwMapped)
                {
                    if (!Utils.Dms.Provider.Document.UnLock(objectId, true))
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                            Path.GetFileName(familyPath).ToLower()), true);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Guards run in this order: project still exists, local path known, user confirms in a
        /// family document, directory can be created, folder still in the project. Any failing
        /// guard shows a message and stops.
        /// </summary>
        public override void Execute(object parameter)
        {
            using (var dt = new ScopesLogger())
            {
                if ( !Application.Instance.ProjectDocument.Document.Exists )
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted,
                        LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                        MessageBoxImage.Hand);
                    return;
                }
                var localPath = _projectFolder.GetLocalPath();
                if (String.IsNullOrEmpty(localPath))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                        LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                        MessageBoxImage.Hand);
                    return;
                }
                var uiDoc = Application.Instance.UIApp.ActiveUIDocument;
                // Only a family document asks for confirmation. A project document goes on to the
                // family picker further down.
                if (uiDoc.Document.IsFamilyDocument && Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.YesNo, MessageBoxImage.Question)
                    == MessageBoxResult.No)
                {
                    return;
                }
                var projectDocument = Application.Instance.ProjectDocument;
                // projectUpdater.NeedUpdate is set only after something was published. The view
                // model is passed as a getter, so it is read when the updater needs it.
                using (var projectUpdater = new ProjectFolderUpdated(projectDocument, _projectFolder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                })
                {
                    try
                    {
                        if (!Directory.Exists(localPath))
                        {
                            Directory.CreateDirectory(localPath);
                        }
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path,
                            LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                    }
                    // Refreshes the folder from the current project by Id so that later calls use
                    // its present mapping state.
                    _projectFolder =
                        projectDocument.Project.GetAllFolders().FirstOrDefault(f => f.Id == _projectFolder.Id);
                    if (null == _projectFolder)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Destination_folder_is_deleted_in_project,
                            LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                    }

                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishRFA, null);
                    // One instance serves every file in this run, so a choice made in the
                    // overwrite dialog for one family is seen when the next family is handled.
                    var dialogParams = new FileOperationDialogParams(FileOperation.FileOperationCreateNewVersion);

                    // publish one family only 
                    if (uiDoc.Document.IsFamilyDocument)
                    {
                        // Looks for a .txt beside the open family's saved file. It stays empty for
                        // an unsaved family, whose PathName is empty.
                        var txtPath = "";
                        var path = uiDoc.Document.PathName;
                        if (!string.IsNullOrEmpty(path))
                        {
                            var dir = Path.GetDirectoryName(path);
                            var name = Path.GetFileNameWithoutExtension(path);
                            if (!string.IsNullOrEmpty(dir) && !string.IsNullOrEmpty(name))
                            {
                                var tempPath = Path.Combine(dir, name + ".txt");
                                if (File.Exists(tempPath))
                                    txtPath = tempPath;
                            }
                        }

                        // Title may lack the extension. "Door" becomes Door.rfa, while "Door.rfa"
                        // is kept as it is.
                        var newPath = Path.Combine(localPath, uiDoc.Document.Title);
                        // PW stores families as .rfa
                        if (!newPath.EndsWith(".rfa", StringComparison.OrdinalIgnoreCase))
                            newPath = newPath + ".rfa";
                        var params1 = uiDoc.Document.OwnerFamily.Parameters.GetAttributes();
                        // The folder's naming rule, fed with the family's parameter attributes,
                        // can change the path. The self-publish check below therefore tests the
                        // final name.
                        newPath = Extenstions.GetNameByRule(_projectFolder, newPath, params1);
                        try
                        {
                            // Full paths are compared without regard to case, so that relative
                            // forms or different casing of the source file still count as
                            // publishing the document onto itself.
                            if (!string.IsNullOrEmpty(path) && Path.GetFullPath(newPath).Equals(Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Cannot_publish_the_family_document_to_itsel,
                                    LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                                    MessageBoxImage.Hand);
                                return;
                            }

                            if (Application.Instance.IsDocumentOpened(newPath, RepositoryType.Local))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.The_destination_family_document_is_opened_in_Revit,
                                    LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK,
                                    MessageBoxImage.Hand);
                                return;
                            }
                            bool? createVersion;
                            // False means the overwrite dialog was closed, and a null
                            // createVersion means nothing should be written. Either way nothing is
                            // saved.
                            if (!_projectFolder.GetOverWriteOptions(newPath, out createVersion, ref dialogParams))
                                return;
                            if (!createVersion.HasValue)
                                return;
                            // The old file is removed first, so SaveAs writes a fresh copy at the
                            // destination.
                            if (File.Exists(newPath))
                                File.Delete(newPath);
                            
                            // After SaveAs, Revit treats newPath as the active document's file.
                            // The publish then uses that saved copy.
                            Application.Instance.UIApp.ActiveUIDocument.Document.SaveAs(newPath);
                            using (new UnlockActiveDocument())
                            {
                                // The result is ignored: NeedUpdate is set even when the upload
                                // failed, and each failure was already reported inside
                                // PublishFamily.
                                PublishFamily(newPath, params1, ref dialogParams, createVersion, txtPath);
                            }
                            projectUpdater.NeedUpdate = true;
                        }
                        catch
                        {
                            // Any exception from the checks, the save or the publish is reported
                            // under the document title, and the command ends.
                            Ump.Provider.WriteError(      string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_, uiDoc.Document.Title), true);                            
                        }
                        return;
                    }

                    // Only editable families are offered, because EditFamily is needed to extract
                    // each one into its own document.
                    var families =
                        new FilteredElementCollector(uiDoc.Document)
                            .OfClass(typeof(Family))
                            .Cast<Family>()
                            .Where(f => f.IsEditable)
                            .Distinct()                            
                            .ToList();

                    var selectFamVm = new SelectFamiliesVm();
                    // Families are sorted by category name, with no category sorting as an empty
                    // name, then by family name. Each item lists the names of its family symbols.
                    selectFamVm.FamilyItems = families.OrderBy(f => (null == f.FamilyCategory) ? "" : f.FamilyCategory.Name).ThenBy(f => f.Name)
                            .Select(f => new FamilyItem(f)
                            {
                                SelectFamiliesVm = selectFamVm,
                                Symbols = f.GetFamilySymbolIds().Select(id => uiDoc.Document.GetElement(id).Name).ToList()
                            })
                            .ToList();

                    var selectFamilyWindow = new SelectFamiliesWindow { SelectFamiliesVm = selectFamVm };
                    // A result of false or null from the window, meaning it was closed or
                    // cancelled, ends the command with nothing published.
                    if (selectFamilyWindow.ShowDialog() != true)
                        return;

                    var isPublish = false;
                    foreach (var fam in selectFamVm.FamilyItems.Where(f => f.IsSelected))
                    {
                        var newPath = Path.Combine(localPath, fam.Name + ".rfa");
                        var attributes = fam.Family.Parameters.GetAttributes();
                        newPath = Extenstions.GetNameByRule(_projectFolder, newPath, attributes);
                        bool? createVersion;
                        // A closed dialog stops the whole batch, while "no" for one file skips
                        // only that family. The dialog state carries over to the next family.
                        if (!_projectFolder.GetOverWriteOptions(newPath, out createVersion, ref dialogParams))
                        {
                            // dlg was closed without any value
                            break;
                        }
                        if (!createVersion.HasValue)
                        {
                            // skip the rest for this family
                            continue;
                        }
                        try
                        {
                            // A destination file that cannot be deleted skips this family, so
                            // SaveAs never meets a locked file.
                            if (File.Exists(newPath))
                                File.Delete(newPath);
                        }
                        catch
                        {
                            Ump.Provider.WriteError(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_ + fam.Name, true);
                            continue;
                        }
                        // EditFamily opens a separate family document, which is saved to newPath
                        // and closed. It returns true only when that save succeeded; exceptions
                        // are logged and give false.
                        var isSucc = PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                        {
                            try
                            {
                                var bufferDocument = uiDoc.Document.EditFamily(fam.Family);
                                if (null != bufferDocument)
                                {
                                    bufferDocument.SaveAs(newPath);
                                    // The extracted document is closed after saving. Only the file
                                    // on disk is used by the publish step.
                                    bufferDocument.Close();
                                    return true;
                                }
                                return false;
                            }
                            catch (Exception ex)
                            {
                                ((ILogger)Utils.Dms.Provider).WriteError(ex.Message);
                            }
                            return false;
                        });
                        if (isSucc)
                        {
                            // Marks that at least one family was saved, whatever PublishFamily
                            // then returns, so the folder view is refreshed.
                            isPublish = true;
                            PublishFamily(newPath, attributes, ref dialogParams, createVersion);
                        }
                        else
                            Ump.Provider.WriteError(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_ + fam.Name, false);
                    }
                    if (isPublish)
                        projectUpdater.NeedUpdate = true;
                }
            }
        }


        /// <summary>
        /// Uses only the stored folder and the active document. Whether the project or the folder
        /// still exists is checked in Execute.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null && Application.Instance.UIApp.ActiveUIDocument != null;
        }
    }
}
