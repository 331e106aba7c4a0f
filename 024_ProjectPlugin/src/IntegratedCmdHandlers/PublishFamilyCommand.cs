/*
 * Exports Revit families into a project folder's local directory and then publishes them to the
 * store that folder is mapped to, either a DMS ("Pw") mapping or a project share, together with a
 * sibling .txt file. Execute handles two cases. If the active document is a family, it saves that
 * document to the target path; otherwise the user picks editable families, and each is saved
 * through EditFamily. Each saved file then goes through PublishFamily. One
 * FileOperationDialogParams value is passed by ref through every overwrite and publish call, so
 * the user's overwrite or version choice carries over from file to file. All of this runs inside a
 * ProjectFolderUpdated scope, whose NeedUpdate flag is set once something has been saved and
 * published.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using ProjectPlugin.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using SolriLia;
using File = System.IO.File;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command behind the "publish family" action; it needs a project folder and an active Revit UI
    /// document to run.
    /// </summary>
    public class PublishFamilyCommand : ObservableCommand
    {
        /// <summary>
        /// Target folder; Execute replaces it with the instance of the same Id found in the current
        /// project, so it becomes null if that folder was deleted.
        /// </summary>
        private ProjectFolder _projectFolder;

        public PublishFamilyCommand(ProjectFolder projectFolder) : base(null)
        {
            _projectFolder = projectFolder;
        }

        /// <summary>
        /// Publishes one saved family file and its .txt companion. When createVersion is null, the
        /// dialog overloads are used, which may prompt the user and record the choice in
        /// dialogParams; a value fixes the choice. Returns false when the folder has no mapping,
        /// when the main publish fails, or when the user cancels or skips the .txt publish.
        /// Failures in attribute updates, .txt copying, .txt publishing or unlocking are only
        /// logged.
        /// </summary>
        private bool PublishFamily(string familyPath, Dictionary<string, string> attributes, ref FileOperationDialogParams dialogParams, bool? createVersion, string txtPath = null)
        {
            string publishResult = null;

            using (new ScopesLogger())
            {
                // A folder that is only locally mapped passes this check; neither publish branch
                // runs for it, but the .txt copy below still happens and the method returns true.
                if (!_projectFolder.IsPwMapped && !_projectFolder.IsProjectShareMapped && !_projectFolder.IsLocallyMapped)
                {
                    return false;
                }
                // Stays empty unless the Pw branch ran; the satellite lookup and the unlock below
                // use it only under IsPwMapped.
                var extGuid = "";

                // Ensures the version-on-publish usage is tracked at most once per call, even
                // though it is checked after both the family and the .txt publish.
                var needVersionWasDisplayed = false;

                // For the family file, the Pw mapping wins over the share mapping; the .txt step
                // below checks both mappings independently.
                if (_projectFolder.IsPwMapped)
                {
                    if (!createVersion.HasValue)
                    {
                        extGuid = _projectFolder.PublishFile(familyPath, out publishResult, ref dialogParams);
                    }
                    else
                    {
                        extGuid = _projectFolder.PublishFile(familyPath, out publishResult, createVersion.Value);
                    }

                    if (string.IsNullOrEmpty(extGuid))
                    {
                        Ump.Provider.WriteError(
                            string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_to_pw,
                                Path.GetFileName(familyPath)?.ToLower()), true);
                        return false;
                    }

                    // A failure to push attributes is reported but does not abort the publish; the
                    // family is already in the DMS at this point.
                    try
                    {
                        RevitUtils.AttributesToDmsDocument(attributes, extGuid, _projectFolder,
                            Dms.Provider.ActiveConnection.Environments);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                        Dms.Provider.WriteError($"Cannot apply the attributed to:{extGuid}");
                    }
                }


                else if (_projectFolder.IsProjectShareMapped)
                {
                    PwdiProjectPresentation.ProjectShare.File publishedFile = null;
                    if (!createVersion.HasValue)
                    {
                        publishedFile = _projectFolder.PublishFileToShare(familyPath, ref dialogParams);
                    }
                    else
                    {
                        publishedFile = _projectFolder.PublishFileToShare(familyPath, createVersion.Value);
                    }
                    if (publishedFile is null)
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_,
                            Path.GetFileName(familyPath)?.ToLower()), true);
                        return false;
                    }
                }

                // lastFileOperation holds the most recent choice made through dialogParams,
                // including choices carried over from earlier files.
                if (dialogParams.lastFileOperation == FileOperation.CreateVersion && !needVersionWasDisplayed)
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                    needVersionWasDisplayed = true;
                }

                var folder = Path.GetDirectoryName(familyPath);

                if (folder != null)
                {
                    // The companion sits beside the published family with the same base name, e.g.
                    // localDir\Door.rfa gives localDir\Door.txt.
                    var txtFile = Path.Combine(folder, Path.GetFileNameWithoutExtension(familyPath) + ".txt");

                    // Copies the source .txt only when one was given, no .txt already exists at
                    // the destination, and the two paths differ ignoring case; an existing
                    // destination .txt is never overwritten.
                    if (!string.IsNullOrEmpty(txtPath) && !File.Exists(txtFile) && !txtFile.Equals(txtPath, StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            File.Copy(txtPath, txtFile);
                        }
                        catch (Exception)
                        {
                            Ump.Provider.WriteWarning("Cant publish copy:" + txtPath);
                        }
                    }

                    // Any .txt already present beside the published family is published, even when
                    // no txtPath was passed, as in the multi-family path of Execute.
                    if (File.Exists(txtFile))
                    {
                        if (_projectFolder.IsPwMapped)
                        {
                            var txtOdmaId = txtFile.GetOdmaidWithConnectionSwitch();

                            // Publishes only if the .txt has no DMS id yet or is not already
                            // registered as a satellite of the family document, so a repeated
                            // publish does not attach it twice.
                            if(string.IsNullOrEmpty(txtOdmaId) || !Dms.Provider.Satellites.Find(extGuid, txtOdmaId))
                            {
                                string txtGuid;

                                if (!createVersion.HasValue)
                                {
                                    txtGuid = _projectFolder.PublishFile(txtFile, out publishResult, ref dialogParams);
                                }
                                else
                                {
                                    txtGuid = _projectFolder.PublishFile(txtFile, out publishResult, createVersion.Value);
                                }

                                // Cancel or Skip on the .txt ends the call with false here, before
                                // the unlock step at the end is reached.
                                if(dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Skip)
                                {
                                    return false;
                                }

                                if (!string.IsNullOrEmpty(txtGuid))
                                {
                                    // Links the .txt document as a satellite of the family
                                    // document identified by extGuid.
                                    Dms.Provider.Satellites.Add(extGuid, txtGuid);
                                }
                                else
                                {
                                    Ump.Provider.WriteWarning("Cant publish:" + txtFile);
                                }
                            }
                        }

                        if (_projectFolder.IsProjectShareMapped)
                        {
                            PwdiProjectPresentation.ProjectShare.File publishedFile = null;
                            if (!createVersion.HasValue)
                            {
                                publishedFile = _projectFolder.PublishFileToShare(txtFile, ref dialogParams);
                            }
                            else
                            {
                                publishedFile = _projectFolder.PublishFileToShare(txtFile, createVersion.Value);
                            }
                            // A failed share publish is logged as an error. Cancel or Skip ends
                            // the call; any other outcome only adds a warning and continues.
                            if (publishedFile is null)
                            {
                                Ump.Provider.WriteError(string.Concat(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_,
                                    Path.GetFileName(familyPath)?.ToLower()), true);

                                if (dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Skip)
                                {
                                    return false;
                                }

                                Ump.Provider.WriteWarning($"Cant publish:{txtFile}");
                            }
                        }

                        if (dialogParams.lastFileOperation == FileOperation.CreateVersion && !needVersionWasDisplayed)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                            needVersionWasDisplayed = true;
                        }
                    }
                }

                // Unlocks (checks in) the DMS family document after publishing; a failure is
                // reported but still leaves the result true.
                if (_projectFolder.IsPwMapped && !Dms.Provider.Document.UnLock(extGuid))
                {
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                        Path.GetFileName(familyPath)?.ToLower()), true);
                }
            }

            return true;
        }

        /// <summary>
        /// Validates the project and output folder, refreshes the target folder, then publishes
        /// either the active family document or the families chosen in a dialog.
        /// </summary>
        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                // The second argument is passed as true; an empty result means there is no output
                // folder to save into.
                var localDir = PwdiProjectPresentation.DmsExtenstions.GetLocalPath(_projectFolder, true);

                if (string.IsNullOrEmpty(localDir))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                var uiDoc = Application.Instance.UIApp.ActiveUIDocument;

                // Publishing the active family document needs the user's confirmation; answering
                // No stops before anything is written.
                if (uiDoc.Document.IsFamilyDocument && MessageBoxResult.No == Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_,LocalizedStrings.PublishFamilyCommand_Execute_Publish_family,
                    MessageBoxButton.YesNo, MessageBoxImage.Question))
                {
                    return;
                }

                var projectDocument = Application.Instance.ProjectDocument;

                // viewModelGetter is a lambda, so the view model is read when the updater uses it
                // rather than now.
                using (var ongetProjectUpdater = new ProjectFolderUpdated(projectDocument, _projectFolder) { viewModelGetter = () => Application.Instance.ProjectViewModel })
                {
                    try
                    {
                        if (!Directory.Exists(localDir))
                        {
                            Directory.CreateDirectory(localDir);
                        }
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family,
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    // Re-resolves the folder by Id against the current project, replacing the
                    // instance captured at construction.
                    _projectFolder = projectDocument.Project.GetAllFolders().FirstOrDefault(f => f.Id == _projectFolder.Id);
                    if (_projectFolder == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Destination_folder_is_deleted_in_project, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family,
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishRFA);

                    // Starts with CreateVersion and two true flags. It is passed by ref through
                    // GetOverWriteOptions and PublishFamily, so each decision feeds into the next
                    // file's prompt.
                    var currentOperation = new FileOperationDialogParams(FileOperation.CreateVersion, true, true);

                    // Remains null until GetOverWriteOptions sets it; null means "skip this file".
                    bool? createVersion = null;

                    if (uiDoc.Document.IsFamilyDocument)
                    {
                        // Picks up a .txt with the same base name next to the family document's
                        // current file, if one exists, so PublishFamily can copy it to the output
                        // folder.
                        var txtFile = "";
                        var currentDocPath = uiDoc.Document.PathName;
                        if (!string.IsNullOrEmpty(currentDocPath))
                        {
                            var folder = Path.GetDirectoryName(currentDocPath);
                            var fileName = Path.GetFileNameWithoutExtension(currentDocPath);

                            if (!string.IsNullOrEmpty(folder) && !string.IsNullOrEmpty(fileName))
                            {
                                var fileInFolder = Path.Combine(folder, fileName + ".txt");
                                if (File.Exists(fileInFolder))
                                {
                                    txtFile = fileInFolder;
                                }
                            }
                        }
                        // Title may lack the extension, e.g. "Door" becomes localDir\Door.rfa,
                        // while "Door.rfa" is left unchanged.
                        var newPath = Path.Combine(localDir, uiDoc.Document.Title);

                        if (!newPath.EndsWith(".rfa", StringComparison.OrdinalIgnoreCase))
                        {
                            newPath += ".rfa";
                        }

                        // The owner family's parameters serve twice: the folder's naming rule uses
                        // them to build the path, and PublishFamily writes them as DMS attributes.
                        var attr = RevitUtils.GetAttributes(Application.Instance.UIApp.ActiveUIDocument.Document.OwnerFamily.Parameters, false, true);
                        newPath = _projectFolder.GetFilePathByRule(newPath, attr);

                        try
                        {
                            // Saving the document over its own file is refused; full paths are
                            // compared ignoring case so relative or differently cased forms still
                            // match.
                            if (!string.IsNullOrEmpty(currentDocPath) && Path.GetFullPath(newPath).Equals(Path.GetFullPath(currentDocPath), StringComparison.OrdinalIgnoreCase))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Cannot_publish_the_family_document_to_itsel, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family,
                                    MessageBoxButton.OK, MessageBoxImage.Hand);
                                return;
                            }

                            if (Application.Instance.IsDocumentOpened(newPath, RepositoryType.Cws))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.The_destination_family_document_is_opened_in_Revit, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family,
                                    MessageBoxButton.OK, MessageBoxImage.Hand);
                                return;
                            }

                            // A false result aborts the whole command; a null createVersion means
                            // the user chose not to overwrite this file.
                            if (!_projectFolder.GetOverWriteOptions(newPath, out createVersion,
                                    ref currentOperation))
                            {
                                return;
                            }
                            if (!createVersion.HasValue)
                            {
                                return;
                            }

                            // Removes any previous file at the destination before SaveAs writes
                            // the new one there.
                            if (System.IO.File.Exists(newPath))
                            {
                                System.IO.File.Delete(newPath);
                            }

                            // After SaveAs the active document refers to newPath, which is the
                            // file that gets published.
                            Application.Instance.UIApp.ActiveUIDocument.Document.SaveAs(newPath);

                            using (new UnlockActiveDocument())
                            {
                                // The publish result is not checked; the folder update is
                                // requested whether or not publishing succeeded.
                                this.PublishFamily(newPath, attr, ref currentOperation, createVersion, txtFile);
                            }

                            ongetProjectUpdater.NeedUpdate = true;

                            return;
                        }
                        catch
                        {
                            Ump.Provider.WriteError(
                                string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_,
                                    uiDoc.Document.Title), true);
                            return;
                        }
                    }

                    // Project document case: only editable families can be opened with EditFamily,
                    // so the others are left out.
                    var families = new FilteredElementCollector(uiDoc.Document)
                        .OfClass(typeof(Family))
                        .Cast<Family>()
                        .Where(f => f.IsEditable).Distinct()
                        .ToList();
                    var selectFamVm = new SelectFamiliesVm();
                    // Sorted by category name, with an empty name when there is no category, then
                    // by family name; each item also lists the names of its types for the dialog.
                    selectFamVm.FamilyItems = families.OrderBy(f => f.FamilyCategory != null ? f.FamilyCategory.Name : "").ThenBy(f => f.Name).Select(f=> new FamilyItem(f)
                    {
                        SelectFamiliesVm = selectFamVm,
                        Symbols = f.GetFamilySymbolIds().Select(id => uiDoc.Document.GetElement(id).Name).ToList()
                    }).ToList();

                    var selectFamWindow = new SelectFamiliesWindow() { SelectFamiliesVm = selectFamVm };

                    // ShowDialog returns a nullable bool, so only an explicit true continues.
                    if (true != selectFamWindow.ShowDialog())
                    {
                        return;
                    }

                    var needUpdateProjectFolder = false;
                    foreach (var fam in selectFamVm.FamilyItems.Where(f => f.IsSelected))
                    {
                        // The family name plus ".rfa" is the default target, which the folder's
                        // naming rule may then rewrite.
                        var newPath = Path.Combine(localDir, fam.Name) + ".rfa";
                        var attr = RevitUtils.GetAttributes(fam.Family.Parameters, false, true);
                        newPath = _projectFolder.GetFilePathByRule(newPath, attr);
                        // false stops the loop, so the remaining families are not processed; null
                        // createVersion skips only this family.
                        if (!_projectFolder.GetOverWriteOptions(newPath, out createVersion,
                                ref currentOperation))
                        {
                            break;
                        }
                        if (!createVersion.HasValue)
                        {
                            continue;
                        }
                        // If an existing target file cannot be deleted, only this family is
                        // skipped.
                        try
                        {
                            if (File.Exists(newPath))
                            {
                                File.Delete(newPath);
                            }
                        }
                        catch
                        {
                            Ump.Provider.WriteError(string.Concat(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_, fam.Name), true);
                            continue;
                        }

                       // Opens the family as a separate document, saves it to newPath and closes
                       // it; an exception is logged and yields false.
                       bool editFunc()
                        {
                            try
                            {
                                var famDoc = uiDoc.Document.EditFamily(fam.Family);
                                if (famDoc != null)
                                {
                                    famDoc.SaveAs(newPath);
                                    famDoc.Close();
                                    return true;
                                }
                            }
                            catch (Exception ex)
                            {
                                Dms.Provider.WriteError(ex.Message);
                            }
                            return false;
                        }

                        // The save runs through ExecuteInCommandContext, and the family is
                        // published only if it reports success. No txtPath is passed here, so only
                        // a .txt already beside newPath gets published.
                        if (PwdiProjectBrowserCommand.ExecuteInCommandContext(editFunc))
                        {
                            needUpdateProjectFolder = true;
                            this.PublishFamily(newPath, attr, ref currentOperation, createVersion);
                        }
                        else
                        {
                            Ump.Provider.WriteError(
                                $"{LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_}{fam.Name}", false);
                        }
                    }

                    // Requests the folder update only if at least one family was saved.
                    if (needUpdateProjectFolder)
                    {
                        ongetProjectUpdater.NeedUpdate = true;
                    }
                }
            }
        }

        /// <summary>
        /// Also becomes false once Execute has found that the folder no longer exists in the
        /// project, since the field is then null.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null && Application.Instance.UIApp.ActiveUIDocument != null;
        }
    }

}
