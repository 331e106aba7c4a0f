/*
 * Saves Revit families as .rfa files into a project folder's local path and then uploads them to
 * whatever the folder is mapped to: a document repository, a project share, or both. Execute
 * either saves the open family document itself, or lets the user pick editable families from the
 * open project document and saves each one through EditFamily. In both cases the file name comes
 * from the folder's naming rule. PublishFamily then uploads each saved file, plus a .txt file with
 * the same base name if one exists, to every mapping the folder has. One FileOperationDialogParams
 * is passed by ref through all uploads, and its lastFileOperation is read after each upload. All
 * of this runs inside a ProjectFolderUpdated scope, and its NeedUpdate flag is set once something
 * was saved and published.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Localization;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Messages;
using SolriLia;
using Document = PwdiProject.Document;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command tied to one project folder, whose instance is swapped for the project's current one
    /// during Execute.
    /// </summary>
    public class PublishFamilyCommand : ObservableCommand
    {
        /// <summary>
        /// Replaced in Execute by the folder with the same Id found in doc.Project. It becomes null
        /// if that folder no longer exists, which makes CanExecute return false from then on.
        /// </summary>
        private ProjectFolder _projectFolder;

        public PublishFamilyCommand(ProjectFolder projectFolder)
        {
            _projectFolder = projectFolder;
        }

        /// <summary>
        /// Returns false when the folder has no mapping, when the repository upload gives an empty
        /// url, when the share upload gives null, or when the user cancels the .txt upload. Returns
        /// true even if the .txt upload only produced a warning. txtPath is a source .txt file that
        /// is copied next to familyPath before upload when none exists there yet.
        /// </summary>
        private bool PublishFamily(string familyPath, Dictionary<string, string> attributes, ref FileOperationDialogParams dialogParams, string txtPath = null)
        {
            using (new ScopesLogger())
            {
                if (!_projectFolder.IsPwMapped && !_projectFolder.IsProjectShareMapped && !_projectFolder.IsLocallyMapped)
                    return false;

                // Stays empty unless the folder is repository-mapped. The satellite link and
                // unlock steps that use it also run only in that case.
                string url = string.Empty;
                string odmaid;

                // Ensures the usage event is sent at most once per call, even though both the
                // family upload and the .txt upload can end with PublishNew.
                bool isVersioningTracked = false;

                if (_projectFolder.IsPwMapped)
                {
                    url = DmsExtenstions.PublishFile(_projectFolder, familyPath, out odmaid, ref dialogParams);
                    if (string.IsNullOrEmpty(url))
                        return false;

                    // Writes the family's parameter attributes onto the uploaded repository
                    // document.
                    ProjectPlugin.Utils.RevitUtils.AttributesToDmsDocument(attributes, url, _projectFolder, Dms.Provider.ActiveConnection.Environments);
                }

                if (_projectFolder.IsProjectShareMapped)
                {
                    var res = DmsExtenstions.PublishFileToShare(_projectFolder, familyPath, ref dialogParams);

                    if (res == null)
                        return false;
                }

                // lastFileOperation holds the result of the most recent upload in this call, which
                // is the share upload when both mappings exist.
                if (dialogParams.lastFileOperation == FileOperation.PublishNew
                    && !isVersioningTracked)
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                    isVersioningTracked = true;
                }

                // GetDirectoryName returns null for a root path, and then the whole .txt handling
                // is skipped.
                string txtpath = Path.GetDirectoryName(familyPath);

                if (txtpath != null)
                {
                    // For example, C:\out\Door.rfa gives C:\out\Door.txt.
                    string txtFile = Path.Combine(txtpath, Path.GetFileNameWithoutExtension(familyPath) + ".txt");

                    // Copies only when a source was given, the target is absent, and the source is
                    // not the target itself (compared case-insensitively). A failed copy only logs
                    // a warning.
                    if (!string.IsNullOrEmpty(txtPath) && !File.Exists(txtFile) && !txtFile.Equals(txtPath, StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            File.Copy(txtPath, txtFile);
                        }
                        catch (Exception)
                        {
                            Ump.Provider.WriteWarning("Cant publish copy:" + txtPath, false);
                        }
                    }

                    if (File.Exists(txtFile))
                    {
                        if (_projectFolder.IsPwMapped)
                        {
                            // The .txt file is uploaded and linked as a satellite of the family's
                            // url only when it has no repository id or is not yet registered as a
                            // satellite of that url.
                            string newOdmaid = txtFile.GetOdmaidWithConnectionSwitch();
                            if (String.IsNullOrEmpty(newOdmaid) || !Dms.Provider.Satellites.Find(url, newOdmaid))
                            {
                                string kuko = DmsExtenstions.PublishFile(_projectFolder, txtFile, out odmaid, ref dialogParams);
                                // Cancel or Unknown ends the call with false, even though the
                                // family file itself was already uploaded.
                                if (dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Unknown)
                                    return false;
                                // An empty result means the .txt upload failed. That is only
                                // warned about, and publishing continues.
                                if (!string.IsNullOrEmpty(kuko))
                                    Dms.Provider.Satellites.Add(url, kuko);
                                else
                                    Ump.Provider.WriteWarning("Cant publish:" + txtFile, false);
                            }
                        }

                        if (_projectFolder.IsProjectShareMapped)
                        {
                            // A null result caused by Cancel or Unknown aborts the call. Any other
                            // null result only logs a warning.
                            if (DmsExtenstions.PublishFileToShare(_projectFolder, txtFile, ref dialogParams) == null)
                            {
                                if (dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Unknown)
                                    return false;

                                Ump.Provider.WriteWarning("Cant publish:" + txtFile, false);
                            }
                        }

                        if (dialogParams.lastFileOperation == FileOperation.PublishNew
                            && !isVersioningTracked)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                            isVersioningTracked = true;
                        }
                    }
                }

                // The family document in the repository is unlocked only after its satellite .txt
                // file has been handled.
                if (_projectFolder.IsPwMapped)
                    Dms.Provider.Document.UnLock(url, true);
            }

            return true;
        }

        /// <summary>
        /// Validates the project and the output path, and asks for confirmation for family
        /// documents. Inside the folder-update scope it then creates the directory, re-reads the
        /// folder, and takes either the single-family branch or the pick-families branch.
        /// </summary>
        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);

                    return;
                }

                // An empty result means the folder has no usable local output path.
                string publishToDir = DmsExtenstions.GetLocalPath(_projectFolder, true);
                if (String.IsNullOrEmpty(publishToDir))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                var uiDoc = Application.Instance.UIApp.ActiveUIDocument;

                // When the active document is a family, answering No to the confirmation aborts
                // the command.
                if (uiDoc.Document.IsFamilyDocument)
                {
                    if (MessageBoxResult.No == Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.YesNo, MessageBoxImage.Question))
                        return;
                }

                ProjectDocument doc = Application.Instance.ProjectDocument;
                // Disposed at the end of the using block below. NeedUpdate is set only on the
                // paths that saved and published something.
                var folderUpdated = new ProjectFolderUpdated(doc, _projectFolder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                };

                using (folderUpdated)
                {
                    try
                    {
                        if (!Directory.Exists(publishToDir))
                            Directory.CreateDirectory(publishToDir);
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // Uses the project's current folder instance with the same Id. If it is null,
                    // the field stays null.
                    _projectFolder = doc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _projectFolder.Id);
                    if (null == _projectFolder)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Destination_folder_is_deleted_in_project, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishRFA, null);

                    // A single dialogParams instance is shared by every PublishFamily call made by
                    // this Execute.
                    FileOperationDialogParams dialogParams = new FileOperationDialogParams(FileOperation.PublishNew, true, true);

                    if (uiDoc.Document.IsFamilyDocument)
                    {
                        // Looks for a .txt file beside the family document's own saved file; for
                        // example, C:\lib\Door.rfa gives C:\lib\Door.txt. It stays empty for an
                        // unsaved document, whose PathName is empty.
                        var txtFile = string.Empty;
                        var path = uiDoc.Document.PathName;
                        if (!string.IsNullOrEmpty(path))
                        {
                            var dir = Path.GetDirectoryName(path);
                            var fileName = Path.GetFileNameWithoutExtension(path);
                            if (!string.IsNullOrEmpty(dir) && !string.IsNullOrEmpty(fileName))
                            {
                                var txtCopyFile = Path.Combine(dir, fileName + ".txt");
                                if (File.Exists(txtCopyFile))
                                    txtFile = txtCopyFile;
                            }
                        }
                        // The document title is used as the file name, and .rfa is appended when
                        // missing; for example, "Door" becomes "Door.rfa".
                        var newPath = Path.Combine(publishToDir, uiDoc.Document.Title);

                        if (!newPath.EndsWith(".rfa", StringComparison.OrdinalIgnoreCase))
                            newPath += ".rfa";
                        var attributes = RevitUtils.GetAttributes(Application.Instance.UIApp.ActiveUIDocument.Document.OwnerFamily.Parameters, false, true);
                        // The folder's naming rule can rewrite the path using the owner family's
                        // parameters.
                        newPath = Extenstions.GetNameByRule(_projectFolder, newPath, attributes);

                        // With a share mapping, the name is further replaced by the next name the
                        // share reports as available.
                        if (_projectFolder.IsProjectShareMapped)
                            newPath = DmsExtenstions.GetNextAvaliableNameOnShare(_projectFolder, newPath);


                        try
                        {
                            // Full paths are compared case-insensitively, so saving the family
                            // over its own file is refused.
                            if (!string.IsNullOrEmpty(path) &&
                                Path.GetFullPath(newPath).Equals(Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Cannot_publish_the_family_document_to_itsel, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            if (Application.Instance.IsDocumentOpened(newPath, RepositoryType.Local))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.The_destination_family_document_is_opened_in_Revit, LocalizedStrings.PublishFamilyCommand_Execute_Publish_family, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            // Any existing target is deleted before SaveAs. An exception from the
                            // checks, the delete or the save logs an error and aborts.
                            if (File.Exists(newPath))
                                File.Delete(newPath);
                            Application.Instance.UIApp.ActiveUIDocument.Document.SaveAs(newPath);
                        }
                        catch
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_, uiDoc.Document.Title), true);
                            return;
                        }

                        // The result of PublishFamily is ignored here, and NeedUpdate is set
                        // afterwards whatever that result was.
                        using (new UnlockActiveDocument())
                        {
                            PublishFamily(newPath, attributes, ref dialogParams, txtFile);
                        }

                        folderUpdated.NeedUpdate = true;
                        return;
                    }

                    // Collects the project's editable families, without duplicates, sorted by
                    // category name (empty when a family has no category) and then by family name.
                    var famFamilies =
                        new FilteredElementCollector(uiDoc.Document).OfClass(typeof(Autodesk.Revit.DB.Family)).Cast
                            <Autodesk.Revit.DB.Family>().Where(f => f.IsEditable).Distinct().OrderBy(f => f.FamilyCategory != null ? f.FamilyCategory.Name : "")
                            .ThenBy(f => f.Name).ToList();
                    
                    var selectFamVm = new SelectFamiliesVm();
                    // Each item gets a back-reference to the view model and the names of its
                    // family symbols.
                    selectFamVm.FamilyItems = famFamilies.Select(f => new FamilyItem(f)
                    {
                        SelectFamiliesVm = selectFamVm,
                        Symbols = f.GetFamilySymbolIds().Select(id => uiDoc.Document.GetElement(id).Name).ToList()
                    }).ToList();

                    SelectFamiliesWindow selectFamWindow = new SelectFamiliesWindow() {SelectFamiliesVm = selectFamVm};

                    if (selectFamWindow.ShowDialog() == true)
                    {
                        bool isPublished = false;

                        // Each selected family is handled on its own: a failed delete or a failed
                        // save logs an error and moves on to the next family.
                        foreach (var fam in selectFamVm.FamilyItems.Where(f => f.IsSelected))
                        {
                            var newPath = Path.Combine(publishToDir, fam.Name + ".rfa");
                            var attributes = RevitUtils.GetAttributes(fam.Family.Parameters, false, true);
                            newPath = Extenstions.GetNameByRule(_projectFolder, newPath, attributes);
                            try
                            {
                                if (File.Exists(newPath))
                                    File.Delete(newPath);
                            }
                            catch
                            {
                                Ump.Provider.WriteError(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_ + fam.Name, true);
                                continue;
                            }
 
                            // Runs EditFamily inside the command context. It returns true only
                            // when an editing document was opened and saved, and any exception is
                            // logged and gives false.
                            bool result = PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                            {
                                try
                                {
                                    Autodesk.Revit.DB.Document editedDoc = uiDoc.Document.EditFamily(fam.Family);
                                    if (null != editedDoc)
                                    {
                                        editedDoc.SaveAs(newPath);
                                        // Closes the editing document once its copy has been saved
                                        // to newPath.
                                        editedDoc.Close();
                                        return true;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Dms.Provider.WriteError(ex.Message);
                                }

                                return false;
                            });

                            if (result)
                            {
                                isPublished = true;

                                // No txtPath is passed here, so only a .txt file that already sits
                                // beside newPath is published.
                                PublishFamily(newPath, attributes, ref dialogParams);
                            }
                            else
                                Ump.Provider.WriteError(LocalizedStrings.PublishFamilyCommand_Execute_Failed_to_publish_ + fam.Name, false);
                        }

                        if (isPublished)
                            folderUpdated.NeedUpdate = true;
                    }
                }
            }
        }

        /// <summary>
        /// Needs a folder and an active UI document. It turns false once Execute has found the
        /// folder deleted.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null && Application.Instance.UIApp.ActiveUIDocument != null;
        }
    }
}
