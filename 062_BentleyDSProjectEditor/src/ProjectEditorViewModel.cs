/*
 * Implements the project and master-drawing commands of the editor's view model. Each RelayCommand
 * pairs a can-execute check with an execute handler, and most handlers act on the ProjectViewModel
 * of the selected tree node. Opening a project goes through a document-selection dialog, then
 * checks whether the project is already open, whether a partner is writing it, version rules and
 * locking; OpenProject then loads the package, wraps it in a ProjectNodeView, adds it to
 * OpenedProjects and registers the document with the shared storage. Saving runs Project.Save,
 * UpdatePackage and UpdateServerCopy in that order. Close, Exit and Save As all go through
 * CloseProjectModel, which backs up the local file so that a cancelled check-in can restore it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Policy;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using CivilDataShortcut;
using DmsApi;
using DmsApi.Dialogs;
using DmsApi.Storage;

namespace Bentley.DSProjectEditor {
    public partial class ProjectEditorViewModel : PropertyObservable, IDisposable {
        /// <summary>
        /// Each successfully opened project document is added here in OpenProject, and
        /// ExitCmdExecute disposes it only after every project has been closed.
        /// </summary>
        private readonly DocumentStorage _storage;
        public System.Windows.Controls.DataGrid Datagrid;
        public System.Windows.Controls.TreeView Treeview;
        private string _findShortcutString;
        private List<DatashortcutViewModel> _datashortcutList;
        private List<ValidationError> _errorsList;
        private int? _withErrorsCount;
        private int? _issuesCount;
        private List<DatashortcutViewModel> _selectedDatashorts;
        private TreeNodeView _selectedNode;
        private RelTreeNodeViewBase _selectedExplorerNode;
        private ICollectionView _dataGridCollection;
        private bool _projectView;
        private bool _masterView;
        public string _filterName;
        public string _filterType;
        public bool? _filterAssociated;
        public string _filterSrc;
        public string _filterSrcName;
        public string _filterUsage;
        public string _filterUseToMatch;

        /// <summary>
        /// Creates every command object the view binds to, pairing each CanExecute predicate with
        /// its Execute handler; the command properties below stay null until this runs.
        /// </summary>
        private void InitProjectCommands() {
            OpenProjectCmd = new RelayCommand(OpenProjectCmdCanExecute, OpenProjectCmdExecute);
            OpenByMasterCmd = new RelayCommand(OpenByMasterCmdCanExecute, OpenByMasterCmdExecute);
            SaveProjectCmd = new RelayCommand(SaveProjectCmdCanExecute, SaveProjectCmdExecute);
            SaveAsProjectCmd = new RelayCommand(SaveAsProjectCmdCanExecute, SaveAsProjectCmdExecute);
            CloseProjectCmd = new RelayCommand(CloseProjectCmdCanExecute, CloseProjectCmdExecute);
            ExitCmd = new RelayCommand(ExitCmdCanExecute, ExitCmdExecute);
            ReloadProjectCmd = new RelayCommand(ReloadProjectCmdCanExecute, ReloadProjectCmdExecute);
            ProjectPropertiesCmd = new RelayCommand(ProjectPropertiesCmdCanExecute, ProjectPropertiesCmdExecute);
            ShowPrjInBrowserCmd = new RelayCommand(ShowPrjInBrowserCmdCanExecute, ShowPrjInBrowserCmdExecute);
            SaveAllProjectsCmd = new RelayCommand(SaveAllProjectsCmdCanExecute, SaveAllProjectsCmdExecute);
            ExportProjectCmd = new RelayCommand(ExportProjectCmdCanExecute, ExportProjectCmdExecute);
            ImportProjectCmd = new RelayCommand(ImportProjectCmdCanExecute, ImportProjectCmdExecute);
            // ShowUsages and ShowAllUsages lack the Cmd suffix that the other command properties
            // use, so bindings must use these exact names.
            ShowUsages = new RelayCommand(ShowUsagesCmdCanExecute, ShowUsagesCmdExecute);
            ShowAllUsages = new RelayCommand(ShowAllUsagesCmdCanExecute, ShowAllUsagesCmdExecute);
            ShowUsagesGraphCmd = new RelayCommand(ShowUsagesGraphCmdCanExecute, ShowUsagesGraphCmdExecute);
            ShowInExplorerCmd = new RelayCommand(ShowInExplorerCmdCanExecute, ShowInExplorerCmdExecute);
            RemoveExplorerNodeCmd = new RelayCommand(RemoveExplorerNodeCmdCanExecute, RemoveExplorerNodeCmdExecute);
            RefreshExplorerNodeCmd = new RelayCommand(RefreshExplorerNodeCmdCanExecute, RefreshExplorerNodeCmdExecute);
            SwitchViewCmd = new RelayCommand(SwitchViewCmdCanExecute, SwitchViewCmdExecute);
            ContentsCmd = new RelayCommand(ContentsCmdCanExecute, ContentsCmdExecute);
            AboutCmd = new RelayCommand(AboutCmdCanExecute, AboutCmdExecute);
        }

        /// <summary>
        /// Auto-properties set once in InitProjectCommands; setting them raises no change
        /// notification.
        /// </summary>
        public RelayCommand OpenProjectCmd { get; set; }
        public RelayCommand SaveProjectCmd { get; set; }
        public RelayCommand SaveAsProjectCmd { get; set; }
        public RelayCommand CloseProjectCmd { get; set; }
        public RelayCommand ReloadProjectCmd { get; set; }
        public RelayCommand ProjectPropertiesCmd { get; set; }
        public RelayCommand ShowPrjInBrowserCmd { get; set; }
        public RelayCommand SaveAllProjectsCmd { get; set; }
        public RelayCommand ExportProjectCmd { get; set; }
        public RelayCommand ImportProjectCmd { get; set; }
        public RelayCommand ExitCmd { get; set; }
        public RelayCommand ShowUsages { get; set; }
        public RelayCommand ShowAllUsages { get; set; }
        public RelayCommand OpenByMasterCmd { get; set; }

        public RelayCommand ShowUsagesGraphCmd { get; set; }
        public RelayCommand ShowInExplorerCmd { get; set; }
        public RelayCommand RemoveExplorerNodeCmd { get; set; }
        public RelayCommand RefreshExplorerNodeCmd { get; set; }

        public RelayCommand SwitchViewCmd { get; set; }

        public RelayCommand ContentsCmd { get; set; }
        public RelayCommand AboutCmd { get; set; }

        /// <summary>
        /// Loads the project package from the document's local application file and shows it as a
        /// new root node that is expanded and selected. If OpenByDMSPRJ returns null, the user is
        /// told and the document is closed and freed, so no node or storage entry is left behind.
        /// Both the model's ProjectName and the node's Name append the version suffix from the
        /// project's id, so two versions of one project can be told apart in the tree.
        /// </summary>
        public void OpenProject(DmsDocument doc, bool readOnly) {
            // The wait cursor lasts for the whole load and is restored when the using block ends,
            // including on the early return.
            using (new WaitCursor()) {
                var project = DataShortcutProject.OpenByDMSPRJ(doc.ApplicationFilePath);
                if (project == null) {
                    MessageWindow.Show(new MvModel() {
                        UpperText = Localisation.Failed_to_open_the_Project,
                        Caption = Localisation.Error,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    doc.Close(CloseDocumentMode.CloseAndFree);
                    return;
                }

                // Runs before any view model is built, and ReloadProjectCmdExecute repeats it
                // after ReloadProject.
                project.RepathDatashortcuts();

                var projectModel = new ProjectViewModel
                {
                    Document = doc,
                    Project = project,
                    ProjectEditorViewModel = this,
                    IsReadOnly = readOnly,
                    ProjectName = project.Name + project.ODMAID.GetVersionSuffix()
                };
                var node = new ProjectNodeView {
                    ProjectModel = projectModel,
                    Name = project.Name + project.ODMAID.GetVersionSuffix(),
                    ToolTip = doc.Moniker,
                    NodeType = DataShortcutType.CivilProject,
                    ProjectEditorViewModel = this
                };
                OpenedProjects.Add(node);
                // The document is registered in storage only on a successful load; the failure
                // path above closes it instead.
                _storage.AddDocument(doc);
                node.IsExpanded = true;
                node.IsSelected = true;

                // The next OpenProjectCmdExecute starts its dialog in the folder stored here.
                DatasourceSessionSettings.LastUsedProjectFolder = doc.Folder.OdmaId;
                RecentListViewModel.AddProjectDocument(doc);
            }
        }

        /// <summary>
        /// Lets the user pick one project document and opens it, then switches to project view. It
        /// returns without opening anything if the dialog is cancelled, the project is already
        /// open, the user declines a project that another application is writing, the document
        /// cannot be opened, it is a version while usage by versions is hidden, or a needed lock
        /// fails.
        /// </summary>
        public void OpenProjectCmdExecute(object parameter) {
            var dlg = new SelectDocumentDialog(Dms.Provider) {
                MultipleSelection = false,
                AllowLocal = false,
                AllowDSSwitch = true,
                Filter = "*.CivilDSProj|*.CivilDSProj||.CivilDSProj"
            };
            // The start folder is set only if an earlier open recorded one; otherwise the dialog
            // keeps its own default.
            if (!string.IsNullOrEmpty(DatasourceSessionSettings.LastUsedProjectFolder)) {
                dlg.Folder = new Folder(DatasourceSessionSettings.LastUsedProjectFolder, Dms.Provider);
            }

            if (dlg.ShowDialog() == DmsDialogResult.OK) {
                // Only the first selected id is checked, since MultipleSelection is false; a
                // project that is already open is not opened twice, and its node is left as it is.
                if (OpenedProjects.Any(v => v.ProjectModel.Document.OdmaId == dlg.SelectedOdmaids.First())) {
                    return;
                }

                // A partner's write use matters only when the user asked for write access.
                // Answering Yes to the prompt downgrades the open to read-only instead of
                // cancelling it.
                if (!dlg.ReadOnly && DocumentUsageType.UsedForWrite ==
                    Dms.Provider.Document.IsUsedByPartner(dlg.SelectedOdmaids.First())) {

                    if (MessageWindow.Show(new MvModel() {
                        UpperText = Localisation.ProjectOpenInOtherApp,
                        Caption = Localisation.ProjectOpenInOtherAppCaption,
                        Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Question
                    }) == MessageBoxResult.No) {
                        return;
                    }
                    
                    // dlg.ReadOnly is passed to OpenProject below, so this also makes the project
                    // model read-only.
                    dlg.ReadOnly = true;
                }

                // A null result is retried once before the failure message is shown.
                var doc = dlg.OpenSelectedDocumentDetached();
                if (doc == null)
                {
                    doc = dlg.OpenSelectedDocumentDetached();
                    if (doc == null)
                    {
                        MessageWindow.Show(new MvModel()
                        {
                            UpperText = Localisation.Failed_to_open_the_Project,
                            Caption = Localisation.Error,
                            Buttons = MessageBoxButton.OK,
                            Image = MessageBoxImage.Hand
                        });
                        return;
                    }
                }

                // The check uses the id of the opened document, so it can only run after the open
                // above.
                if (HideUsageByVersions && doc.OdmaId.IsVersion()) {
                    MessageWindow.Show(new MvModel() {
                        UpperText = Localisation.Cannot_open_document_version_while_disabled_usage_from_versions,
                        Caption = Localisation.Error,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    return;
                }

                // Because && short-circuits, Lock is tried only when the user wants write access
                // but the document came back read-only; if Lock succeeds, the open goes on with
                // write access.
                if (doc.IsReadOnly && !dlg.ReadOnly && !doc.Lock()) {
                    MessageWindow.Show(new MvModel {
                        UpperText = Localisation.Failed_to_open_the_Project__cannot_lock_the_document,
                        MonikerList = new List<string>() { doc.Moniker },
                        Caption = Localisation.Error,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    return;
                }

                OpenProject(doc, dlg.ReadOnly);

                // Project view is switched on only after a successful open, because every failure
                // path above returns first.
                ProjectView = true;
            }
        }

        public bool OpenProjectCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Opens every project package that the drawing references and that is not already open,
        /// then shows the drawing as a master node for exploration. Reference ids are collected
        /// before the drawing is closed, because they are read from the open drawing. A master node
        /// already listed for the same id is reselected and expanded instead of being added again.
        /// </summary>
        public void OpenMaster(DmsDocument dwg, bool openProjectsReadOnly) {
            var referenceOdmaids = new List<string>();
            foreach (var referenceOdmaid in dwg.References.ReferenceInformation
                         .Select(r => r.Odmaid).Distinct()) {
                // Example: a drawing that references A.CivilDSProj twice, B.dwg and an already
                // open C.CivilDSProj gives three distinct ids, and only A is queued.
                if (Dms.Provider.DocumentInfo.GetFileName(referenceOdmaid).EndsWith(".CivilDSProj") &&
                    !OpenedProjects.Any(v => v.ProjectModel.Document.OdmaId == referenceOdmaid)) {
                    referenceOdmaids.Add(referenceOdmaid);
                }
            }
            // The recent master list gets the drawing before it is closed.
            RecentMasterListViewModel.AddProjectDocument(dwg);
            dwg.Close();
            foreach (var referenceOdmaid in referenceOdmaids) {
                // Each project is opened by id through the provider, not through the closed
                // drawing, and all of them share the read-only choice passed by the caller.
                var projdoc = Dms.Provider.Storage.OpenDetached(referenceOdmaid);
                OpenProject(projdoc, openProjectsReadOnly);
            }
            var node = OpenedForExploration.OfType<MasterTreeNodeView>().FirstOrDefault(n => n.OdmaId == dwg.OdmaId);
            if (node != null) {
                node.IsSelected = true;
                node.IsExpanded = true;
                return;
            }
            OpenedForExploration.Add(new MasterTreeNodeView(this, dwg.OdmaId) { IsExpanded = true, IsSelected = true });
        }

        /// <summary>
        /// Lets the user pick a drawing, opened read-only, and hands it to OpenMaster, then
        /// switches to the explorer view. dlg.ReadOnly starts true and is passed on as the
        /// read-only flag for the referenced projects. The last master-drawing folder is updated
        /// only after the open and version checks pass.
        /// </summary>
        public void OpenByMasterCmdExecute(object parameter) {
            var dlg = new SelectDocumentDialog(Dms.Provider) {
                MultipleSelection = false,
                AllowLocal = false,
                AllowDSSwitch = true,
                Filter = "*.dwg|*.dwg||.dwg",
                ReadOnly = true,
                Folder = new Folder(DatasourceSessionSettings.LastUsedMasterDrawingFolder, Dms.Provider)
            };

            if (dlg.ShowDialog() == DmsDialogResult.OK) {
                // As in OpenProjectCmdExecute, a null result is retried once.
                var doc = dlg.OpenSelectedDocumentDetached(OpenDocumentMode.ReadOnly);
                if (doc == null) {
                    doc = dlg.OpenSelectedDocumentDetached(OpenDocumentMode.ReadOnly);
                }
                if (doc == null) {
                    MessageWindow.Show(new MvModel() {
                        UpperText = Localisation.Failed_to_open_the_document,
                        Caption = Localisation.Error,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    return;
                }

                // Same version rule as for projects, checked on the opened drawing's id.
                if (HideUsageByVersions && doc.OdmaId.IsVersion()) {
                    MessageWindow.Show(new MvModel() {
                        UpperText = Localisation.Cannot_open_document_version_while_disabled_usage_from_versions,
                        Caption = Localisation.Error,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    return;
                }

                DatasourceSessionSettings.LastUsedMasterDrawingFolder = doc.Folder.OdmaId;

                OpenMaster(doc, dlg.ReadOnly);
                ExplorerView = true;
            }
        }

        public bool OpenByMasterCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Discards unsaved changes to the selected project after the user confirms. The document
        /// is freed and closed with release from the lock server, then reopened by the same id in
        /// read-write transient mode. The project is then reloaded and repathed, the modified flag
        /// is cleared, and the tree node's children and the data shortcut list are rebuilt.
        /// </summary>
        public void ReloadProjectCmdExecute(object parameter) {
            if (MessageWindow.Show(new MvModel() {
                UpperText = Localisation.Do_you_want_to_revert_all_changes,
                Caption = Localisation.Revert,
                Buttons = MessageBoxButton.YesNo,
                Image = MessageBoxImage.Question
            }) == MessageBoxResult.No) {
                return;
            }

            SelectedNode.ProjectModel.Document.Free();
            SelectedNode.ProjectModel.Document.Close(CloseDocumentMode.CloseAndReleaseFromLockServer);
            // The id is read from the just-closed document object in the same statement that
            // replaces it on the model.
            SelectedNode.ProjectModel.Document = Dms.Provider.Storage.OpenDetached(
                SelectedNode.ProjectModel.Document.OdmaId, 
                OpenDocumentMode.ReadWriteFreeIfCheckedOutByMe | OpenDocumentMode.Transient);

            SelectedNode.ProjectModel.Project.ReloadProject(true);
            SelectedNode.ProjectModel.Project.RepathDatashortcuts();
            SelectedNode.ProjectModel.IsModified = false;
            SelectedNode.ProjectModel.ResetReferencesToProject();
            SelectedNode.ProjectModel.ResetSourceDocumentMonikers();
            // Matching by model reference finds the root ProjectNodeView that holds this model,
            // and only that node's children are reset.
            var node = OpenedProjects.FirstOrDefault(p => p.ProjectModel == SelectedNode.ProjectModel);
            node?.ResetChildren();
            UpdateDatashortcutList(true, true);
        }

        /// <summary>
        /// Enabled only when a node is selected and its project has unsaved changes, the same rule
        /// that Save uses.
        /// </summary>
        public bool ReloadProjectCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.ProjectModel.IsModified;
        }

        public void ProjectPropertiesCmdExecute(object parameter) {
            Dms.Provider.UI.DocumentProperties(SelectedNode.ProjectModel.Document.OdmaId);
        }

        /// <summary>
        /// Properties, Save As, Close and Show in Browser are limited to project root nodes, while
        /// Save and Reload accept any selected node whose model is modified.
        /// </summary>
        public bool ProjectPropertiesCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        /// <summary>
        /// Writes the project, repackages it, updates the document's server copy and resets
        /// references, then clears the modified flag. An exception in any of these steps shows one
        /// failure message naming the project and leaves IsModified true, so Save stays enabled for
        /// another attempt.
        /// </summary>
        public void SaveProjectCmdExecute(object parameter) {
            try {
                SelectedNode.ProjectModel.Project.Save();

                SelectedNode.ProjectModel.Project.UpdatePackage();
                SelectedNode.ProjectModel.Document.UpdateServerCopy();
                SelectedNode.ProjectModel.ResetReferencesToProject();
                SelectedNode.ProjectModel.IsModified = false;
            }
            catch {
                MessageWindow.Show(new MvModel() {
                    UpperText = Localisation.Failed_to_save_project,
                    Caption = Localisation.Save_Project,
                    ItemsList = new List<string>() { SelectedNode.ProjectModel.Project.Name },
                    Buttons = MessageBoxButton.OK,
                    Image = MessageBoxImage.Hand
                });
            }
        }

        public bool SaveProjectCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.ProjectModel.IsModified;
        }


        /// <summary>
        /// Closes a project's document. For a writable project it first saves locally and offers
        /// the provider's check-in dialog; a read-only project skips straight to Close. The local
        /// file is copied to a temp file before UpdatePackage and SaveLocally run, and if the user
        /// cancels the dialog that copy is written back, so the local file returns to its content
        /// from before the close. A failed local save only shows a message, and the dialog is still
        /// offered.
        /// </summary>
        private void CloseProjectModel(ProjectViewModel projectModel, bool leaveCopy = false)
        {
            if (!projectModel.IsReadOnly)
            {
                var tempFileName = Path.GetTempFileName();
                try
                {
                    // Overwrite is needed because GetTempFileName has already created an empty
                    // file under that name.
                    File.Copy(projectModel.Document.ApplicationFilePath, tempFileName, true);
                    projectModel.Project.UpdatePackage();
                    projectModel.Document.SaveLocally();
                }
                catch
                {
                    MessageWindow.Show(new MvModel()
                    {
                        UpperText = Localisation.Failed_to_save_project,
                        Caption = Localisation.Save_Project,
                        ItemsList = new List<string>() { projectModel.Project.Name },
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                }

                // Cancel here only restores the local file; the document is still closed below.
                if (Dms.Provider.UI.CloseDialog(
                        Localisation.ProjectEditorViewModel_CloseProjectModel_Check_In,
                        new List<string> {projectModel.Document.OdmaId}, leaveCopy)
                    == CloseDialogResult.Cancel)
                {
                    try
                    {
                        // Errors while restoring the backup are ignored, and the document is
                        // closed either way.
                        File.Copy(tempFileName, projectModel.Document.ApplicationFilePath, true);
                    }
                    catch
                    {
                    }
                }
            }

            // Reached for every project, read-only or not, whatever the dialog returned.
            projectModel.Document.Close();
        }

        /// <summary>
        /// Saves the selected project under a new document chosen by the user and moves the node
        /// over to it. The old document is closed through CloseProjectModel. The project is then
        /// saved as a new package in the new document's work folder with a fresh Guid, source
        /// drawings are optionally copied, and every data shortcut is added to the new document's
        /// set before the server copy is updated. The node ends up writable, unmodified and renamed
        /// to the new project's name.
        /// </summary>
        public void SaveAsProjectCmdExecute(object parameter) {
            var saveAsDlg = new SaveDocumentDialog(Dms.Provider) {
                AllowLocal = false,
                AllowDSSwitch = false,
                DefaultFormat = SaveFormat.FromExtension(Path.GetExtension(SelectedNode.ProjectModel.Document.FileName)),
                Folder = SelectedNode.ProjectModel.Document.Folder,
                Name = Path.GetFileName(SelectedNode.ProjectModel.Document.FileName),
                OriginalDocument = SelectedNode.ProjectModel.Document
            };

            if (saveAsDlg.ShowDialog() == DmsDialogResult.OK) {
                // Exchange entries from this project point at the old project object, which SaveAs
                // replaces, so the whole exchange list is cleared and both dependent properties
                // are announced.
                if (ExchangeDatashorts.Any(ds => ds.DataShortcut.Project == SelectedNode.ProjectModel.Project)) {
                    ExchangeDatashorts.Clear();
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
                }

                // Held in a local because the model's Document is replaced with it once the old
                // document is closed.
                var savedDocument = saveAsDlg.SavedDocument;

                // leaveCopy true is passed to the check-in dialog for the old document before the
                // node switches to the new one.
                CloseProjectModel(SelectedNode.ProjectModel, true);


                SelectedNode.ProjectModel.Document = savedDocument;
                // SaveAs returns a new project object that replaces the model's project; it is
                // named after the saved file name without its extension.
                SelectedNode.ProjectModel.Project = SelectedNode.ProjectModel.Project.SaveAs(
                    savedDocument.Folder.WorkdirPath,
                    Path.GetFileNameWithoutExtension(savedDocument.FileName),
                    Guid.NewGuid());

                if (MessageWindow.Show(new MvModel() {
                    UpperText = Localisation.Do_you_want_to_create_a_copy_for_Source_drawings_,
                    Caption = Localisation.Project_Save_As___,
                    Buttons = MessageBoxButton.YesNo,
                    Image = MessageBoxImage.Question
                }) == MessageBoxResult.Yes) {
                    // The destination starts at the last used source drawing folder, and
                    // SelectFolder updates it through ref when the user picks one.
                    var destinationFolder = DatasourceSessionSettings.LastUsedSourceDrawingFolder;
                    if (Dms.Provider.UI.SelectFolder(Localisation.Select_Destination_Folder, true, false, ref destinationFolder) == DmsDialogResult.OK) {
                        using (new WaitCursor()) {
                            var mappingOldPathToNew = new Dictionary<string, string>();
                            // Tracks shortcuts already handled, so that a group sharing one source
                            // file is copied only once. After the first member is copied, the rest
                            // of its group is pointed at it and added here, so the loop skips
                            // them.
                            var alreadyCopiedList = new List<DataShortcut>();
                            foreach (var ds in SelectedNode.ProjectModel.Project.Items) {
                                if (!alreadyCopiedList.Contains(ds)) {
                                    // Children and same-source groups are captured before the copy
                                    // changes the shortcut's source.
                                    var childrenDatashortcuts = ds.GetChildrenDatashortcut();
                                    var sameSourceDatashortcuts = ds.GetDatashortcutsWithSameSource();

                                    // On a failed copy the shortcut is reported and skipped
                                    // without being added to alreadyCopiedList, so its same-source
                                    // siblings are still tried on their own turn.
                                    if (!CopySourceFileToFolder(
                                            SelectedNode.ProjectModel, ds, destinationFolder, mappingOldPathToNew)) {
                                        MessageWindow.Show(new MvModel {
                                            UpperText =
                                                Localisation.Cannot_copy_source_document_for_Data_Shortcut_,
                                            DatashortcutList = new List<DataShortcut> { ds },
                                            Caption = Localisation.Project_Save_As___,
                                            Buttons = MessageBoxButton.OK,
                                            Image = MessageBoxImage.Hand
                                        });
                                        continue;
                                    }

                                    alreadyCopiedList.Add(ds);

                                    if (childrenDatashortcuts.Any()) {
                                        // The children captured before the copy are linked to ds
                                        // again after it.
                                        childrenDatashortcuts.SetParentBy(ds);
                                    }

                                    if (sameSourceDatashortcuts.Any()) {
                                        // Children of cross-section shortcuts in the group are
                                        // collected before SetSourceBy changes their source, then
                                        // linked to their parents again afterwards. Example: a
                                        // group of one cross-section with two children and one
                                        // other shortcut gives a one-entry dictionary, and those
                                        // two children are linked to the cross-section after the
                                        // source update.
                                        var dictionary = sameSourceDatashortcuts
                                            .Where(d => d.Type == DataShortcutType.CrossSection)
                                            .ToDictionary(d => d, d => d.GetChildrenDatashortcut());

                                        sameSourceDatashortcuts.SetSourceBy(
                                            SelectedNode.ProjectModel.Document, ds);

                                        foreach (var parent in dictionary) {
                                            parent.Value.SetParentBy(parent.Key);
                                        }

                                        alreadyCopiedList.AddRange(sameSourceDatashortcuts);
                                    }
                                }
                            }

                            SelectedNode.ProjectModel.Project.UpdatePackage();
                        }
                    }
                }

                // Runs whether or not sources were copied, adding every current shortcut to the
                // new document's set.
                foreach (var ds in SelectedNode.ProjectModel.Project.Items) {
                    savedDocument.AddDatashortcutToSet(ds);
                }

                // Packaging comes before UpdateServerCopy, so the server receives the updated
                // package.
                SelectedNode.ProjectModel.Project.UpdatePackage();
                savedDocument.UpdateServerCopy();
                SelectedNode.ProjectModel.ResetReferencesToProject();
                if (SelectedNode is ProjectNodeView projectNode) {
                    projectNode.ResetChildren();
                }

                SelectedNode.Name = SelectedNode.ProjectModel.Project.Name;
                SelectedNode.ProjectModel.IsModified = false;
                // The new document is writable even if the original project was opened read-only.
                SelectedNode.ProjectModel.IsReadOnly = false;
                SelectedNode.RaisePropertiesChanged();

                DatasourceSessionSettings.LastUsedProjectFolder = savedDocument.Folder.OdmaId;
                RecentListViewModel.AddProjectDocument(savedDocument);

                // The list is rebuilt because the model now holds a different project object.
                UpdateDatashortcutList(true, true);
            }
        }

        public bool SaveAsProjectCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        /// <summary>
        /// Closes the selected project and removes its node. The exchange check runs after
        /// CloseProjectModel but still compares against the model's project, which closing does not
        /// replace.
        /// </summary>
        public void CloseProjectCmdExecute(object parameter) {
            CloseProjectModel(SelectedNode.ProjectModel, false);
            if (ExchangeDatashorts.Any(ds => ds.DataShortcut.Project == SelectedNode.ProjectModel.Project)) {
                ExchangeDatashorts.Clear();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
            }

            // CloseProjectCmdCanExecute limits this to project nodes, so the cast refers to the
            // node that was just closed.
            OpenedProjects.Remove(SelectedNode as ProjectNodeView);
        }

        public bool CloseProjectCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        /// <summary>
        /// Closes every open project in turn through CloseProjectModel, each with its own check-in
        /// prompt, then clears the tree, disposes the shared storage and shuts down the
        /// application. The storage is disposed only after all project documents have been closed.
        /// </summary>
        public void ExitCmdExecute(object parameter) {
            foreach (var projectModel in OpenedProjects
                         .Select(op => op.ProjectModel)) {
                CloseProjectModel(projectModel);
            }

            OpenedProjects.Clear();
            _storage.Dispose();
            Application.Current.Shutdown();
        }

        public bool ExitCmdCanExecute(object parameter) {
            return true;
        }

        public void ShowPrjInBrowserCmdExecute(object parameter) {
            Dms.Provider.Document.ShowInBrowser(SelectedNode.ProjectModel.Document.OdmaId);
        }

        public bool ShowPrjInBrowserCmdCanExecute(object parameter) {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        /// <summary>
        /// Saves each modified project with the same steps as SaveProjectCmdExecute. A failure
        /// shows a message for that project only, and the loop goes on to the rest; the failed
        /// project stays modified.
        /// </summary>
        public void SaveAllProjectsCmdExecute(object parameter) {
            foreach (var node in OpenedProjects) {
                if (node.ProjectModel.IsModified) {
                    try {
                        node.ProjectModel.Project.Save();

                        node.ProjectModel.Project.UpdatePackage();
                        node.ProjectModel.Document.UpdateServerCopy();
                        node.ProjectModel.ResetReferencesToProject();
                        node.ProjectModel.IsModified = false;
                    }
                    catch {
                        MessageWindow.Show(new MvModel() {
                            UpperText = Localisation.Failed_to_save_project,
                            Caption = Localisation.Save_Project,
                            ItemsList = new List<string>() { node.ProjectModel.Project.Name },
                            Buttons = MessageBoxButton.OK,
                            Image = MessageBoxImage.Hand
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Enabled when at least one open project has unsaved changes, and false when no project is
        /// open.
        /// </summary>
        public bool SaveAllProjectsCmdCanExecute(object parameter) {
            return OpenedProjects.Any(p => p.ProjectModel.IsModified);
        }
    }
}
