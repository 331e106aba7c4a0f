/*
 * Implements project export and import, usage reports and the usage graph, the explorer tree
 * commands, help and about, and repair commands for data shortcut validation errors. Export writes
 * the selected project to a disk folder; import reads a project from disk and places it into a
 * chosen datasource folder. Explorer commands keep the OpenedForExploration nodes in step with
 * opened projects by comparing ODMA ids and LastChanged stamps. The repair commands work on
 * SelectedDatashorts with a closing report when their parameter is null, or on a passed collection
 * without one. FixAllCmdExecute runs them in sequence over the whole project and reports how far
 * the error count dropped.
 */
using CivilDataShortcut;
using DmsApi;
using DmsApi.Storage;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Bentley.DSProjectEditor
{
    public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
    {
        #region commands
        /// <summary>
        /// Export is refused when the chosen folder already has a subfolder named after the
        /// project. Otherwise the project is exported into a working directory built on that
        /// folder, and a confirmation is shown only when ExportProject returns a project.
        /// </summary>
        public void ExportProjectCmdExecute(object parameter)
        {
            FolderBrowserDialog folderDlg = new FolderBrowserDialog
            {
                Description = Localisation.ProjectEditorViewModel_ExportProjectCmdExecute_Select_location_to_export_Project
            };
            if (folderDlg.ShowDialog() == DialogResult.OK)
            {
                if (System.IO.Directory.Exists(System.IO.Path.Combine(folderDlg.SelectedPath, SelectedNode.ProjectModel.Project.Name)))
                    MessageWindow.Show(new MvModel
                    {
                        UpperText = Localisation.Project_is_already_exist_in_destination_location,
                        Caption = Localisation.Project_Export,
                        Buttons = System.Windows.MessageBoxButton.OK,
                        Image = System.Windows.MessageBoxImage.Error
                    });
                else
                {
                    WorkingDirectory dir = new WorkingDirectory(folderDlg.SelectedPath, "");
                    var project = SelectedNode.ProjectModel.Project.ExportProject(dir);
                    if (project != null)
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.Project_was_exported,
                            Caption = Localisation.Project_Export,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Information
                        });
                }
            }
        }

        public bool ExportProjectCmdCanExecute(object parameter)
        {
            // The property pattern is true only for a non-null node whose IsProjectNode is true.
            return SelectedNode is { IsProjectNode: true };
        }

        public void ImportProjectCmdExecute(object parameter)
        {
            FolderBrowserDialog folderDlg = new FolderBrowserDialog
            {
                Description = Localisation.ProjectEditorViewModel_ImportProjectCmdExecute_Select_location_of_Project_to_import
            };
            if (folderDlg.ShowDialog() == DialogResult.OK)
            {
                // The chosen folder is treated as the project folder inside a working directory.
                // Choosing C:\work\Roads scans C:\work and looks for a project named Roads.
                string sourceDir = System.IO.Directory.GetParent(folderDlg.SelectedPath).FullName;
                string projectName = System.IO.Path.GetFileName(folderDlg.SelectedPath);
                WorkingDirectory dir = new WorkingDirectory(sourceDir);
                // Reload fills Projects from disk before the lookup by name.
                dir.Reload();
                DataShortcutProject project = dir.Projects.Values
                    .FirstOrDefault(p => p.Name == projectName);
                if (project == null)
                {
                    MessageWindow.Show(new MvModel
                    {
                        UpperText = string.Format(Localisation.Cannot_find_valid___0___Project, projectName),
                        Caption = Localisation.Project_Import,
                        Buttons = System.Windows.MessageBoxButton.OK,
                        Image = System.Windows.MessageBoxImage.Error
                    });
                    return;
                }

                // The destination is picked through the DMS folder dialog, starting at the last
                // used project folder.
                var projectDir = DatasourceSessionSettings.LastUsedProjectFolder;
                if (Dms.Provider.UI.SelectFolder(
                        Localisation.Select_Destination_Folder,
                        true,
                        false, ref projectDir) == DmsDialogResult.OK)
                {
                    Folder currentFolder = new Folder(projectDir, Dms.Provider);
                    // Import is refused when the destination folder already holds a document named
                    // like the project's package file.
                    if (Dms.Provider.Folder.FindDocument(currentFolder.OdmaId, System.IO.Path.GetFileName(project.PackageFileName)).Any())
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = LocalizedStrings.AlreadyExistProject,
                            Caption = Localisation.Project_Import,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Error
                        });
                        return;
                    }
                    WorkingDirectory env = new WorkingDirectory(currentFolder.WorkdirPath, currentFolder.OdmaId);
                    var importedProject = project.ImportProject(env);
                    if (importedProject != null)
                    {
                        // The imported project's server copy is updated right away. Opening is
                        // then offered: Yes opens it detached and read-only, and No unlocks the
                        // document.
                        Dms.Provider.Document.UpdateServerCopy(importedProject.ODMAID);
                        if (MessageWindow.Show(new MvModel()
                        {
                            UpperText = Localisation.Project_was_imported_to,
                            MonikerList = new List<string>() { Dms.Provider.DocumentInfo.GetMoniker(importedProject.ODMAID) },
                            LowerText = Localisation.Do_you_want_to_open_it_,
                            Caption = Localisation.Project_Import,
                            Buttons = System.Windows.MessageBoxButton.YesNo,
                            Image = System.Windows.MessageBoxImage.Question
                        }) == System.Windows.MessageBoxResult.Yes)
                        {
                            DmsDocument doc = Dms.Provider.Storage.OpenDetached(importedProject.ODMAID, OpenDocumentMode.ReadOnly);
                            OpenProject(doc, true);
                        }
                        else
                        {
                            Dms.Provider.Document.UnLock(importedProject.ODMAID);
                        }
                    }
                    else
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.FailedToImportProject,
                            Caption = Localisation.Project_Import,
                            Image = System.Windows.MessageBoxImage.Error
                        });
                }
            }
        }

        public bool ImportProjectCmdCanExecute(object parameter)
        {
            // Import needs no selection, so it is always available.
            return true;
        }

        public void ShowUsagesCmdExecute(object parameter)
        {
            // Usages are collected for the selected project only, with that project set as the
            // collector's root.
            DependencyCollector dependencyCollector = new DependencyCollector(SelectedNode.ProjectModel);
            dependencyCollector.RootProject = SelectedNode.ProjectModel.Project;

            ReferenceViewWindow window = new ReferenceViewWindow(new DatashortcutRelationsViewModel(dependencyCollector))
            {
                Owner = System.Windows.Application.Current.MainWindow
            };
            window.ShowDialog();
        }

        public bool ShowUsagesCmdCanExecute(object parameter)
        {
            return SelectedNode is { IsProjectNode: true };
        }

        public void ShowAllUsagesCmdExecute(object parameter)
        {
            // All opened projects are passed to the collector, and no root project is set.
            DependencyCollector dependencyCollector = new DependencyCollector(OpenedProjects.Select(p => p.ProjectModel));
            ReferenceViewWindow window = new ReferenceViewWindow(new DatashortcutRelationsViewModel(dependencyCollector))
            {
                Owner = System.Windows.Application.Current.MainWindow
            };
            window.ShowDialog();
        }

        public bool ShowAllUsagesCmdCanExecute(object parameter)
        {
            return OpenedProjects != null && OpenedProjects.Any();
        }


        public void ShowUsagesGraphCmdExecute(object parameter)
        {
            // The graph window receives the same kind of collector as ShowAllUsages, built over
            // every opened project.
            DependencyCollector dependencyCollector = new DependencyCollector(OpenedProjects.Select(p => p.ProjectModel));

            GraphViewWindow window =
                new GraphViewWindow(new DatashortcutRelationsViewModel(dependencyCollector))
                {
                    Owner = System.Windows.Application.Current.MainWindow
                };
            window.ShowDialog();
        }

        public bool ShowUsagesGraphCmdCanExecute(object parameter)
        {
            return OpenedProjects != null && OpenedProjects.Any();
        }


        public void ShowInExplorerCmdExecute(object parameter)
        {
            // An explorer node for the selected project is matched by ODMA id.
            var node = OpenedForExploration.OfType<ProjectTreeNodeView>().FirstOrDefault(node =>
                node.DataShortcutProject.ODMAID == SelectedNode.ProjectModel.Project.ODMAID);

            if (node != null)
            {
                // A node whose LastChanged equals the project's is reused and brought into view. A
                // stale node is removed and replaced by a fresh one built from the current project
                // model.
                if (node.LastChanged == SelectedNode.ProjectModel.LastChanged)
                {
                    node.IsSelected = true;
                    node.IsExpanded = true;
                    ExplorerView = true;
                    return;
                }
                else
                {
                    OpenedForExploration.Remove(node);
                }
            }

            OpenedForExploration.Add(new ProjectTreeNodeView(this, SelectedNode.ProjectModel)
            {
                IsExpanded = true,
                IsSelected = true
            });
            ExplorerView = true;
        }

        public bool ShowInExplorerCmdCanExecute(object parameter)
        {
            return SelectedNode is { IsProjectNode: true };
        }


        public void RemoveExplorerNodeCmdExecute(object parameter)
        {
            // Only top-level explorer nodes can be removed, as enforced by the Contains check in
            // RemoveExplorerNodeCmdCanExecute.
            OpenedForExploration.Remove(SelectedExplorerNode);
        }

        public bool RemoveExplorerNodeCmdCanExecute(object parameter)
        {
            return ExplorerView &&
                   SelectedExplorerNode != null &&
                   OpenedForExploration.Contains(SelectedExplorerNode);
        }


        public void RefreshExplorerNodeCmdExecute(object parameter)
        {
            var dsNode = SelectedExplorerNode as DataShortcutTreeNodeView;
            var prjNode = SelectedExplorerNode as ProjectTreeNodeView;

            if (prjNode != null)
            {
                // The owning opened project is first looked up by instance, then by ODMA id, which
                // finds a project that was reopened since the node was built.
                var project = OpenedProjects.FirstOrDefault(prj => prjNode.DataShortcutProject == prj.ProjectModel.Project);

                if (project == null)
                {
                    project = OpenedProjects.FirstOrDefault(prj => prjNode.DataShortcutProject.ODMAID == prj.ProjectModel.Project.ODMAID);

                    if (project == null)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.There_is_no_opened_project_for_this_object,
                            Caption = Localisation.RefreshNode,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Warning
                        });
                        return;
                    }

                    // If another explorer node already shows the reopened project instance, the
                    // stale node is removed and the other one is selected, rather than keeping two
                    // nodes for one project.
                    var proposeProjectNode = OpenedForExploration.OfType<ProjectTreeNodeView>().FirstOrDefault(node => node.DataShortcutProject == project.ProjectModel.Project);
                    if (proposeProjectNode != null)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.Actual_project_is_already_explored_under_another_node,
                            Caption = Localisation.RefreshNode,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Warning
                        });
                        OpenedForExploration.Remove(SelectedExplorerNode);
                        proposeProjectNode.IsSelected = true;
                        proposeProjectNode.IsExpanded = true;
                        return;
                    }
                }

                // The node is rebuilt only when its LastChanged differs from the project's.
                if (prjNode.LastChanged != project.ProjectModel.LastChanged)
                    prjNode.RefreshNode(project.ProjectModel);
            }
            else if (dsNode != null)
            {
                // Shortcut nodes use the same two-step lookup of their project: by instance, then
                // by ODMA id.
                var project = OpenedProjects.FirstOrDefault(prj => dsNode.DataShortcut.Project == prj.ProjectModel.Project);

                if (project == null)
                {
                    project = OpenedProjects.FirstOrDefault(prj => dsNode.DataShortcut.Project.ODMAID == prj.ProjectModel.Project.ODMAID);

                    if (project == null)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.There_is_no_opened_project_for_this_object,
                            Caption = Localisation.RefreshNode,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Warning
                        });
                        return;
                    }

                    // A duplicate node is one on the reopened project whose shortcut matches by
                    // handles only.
                    var proposeDsNode = OpenedForExploration.OfType<DataShortcutTreeNodeView>().FirstOrDefault(node =>
                        node.DataShortcut.Project == project.ProjectModel.Project &&
                        node.DataShortcut.IsMatching(dsNode.DataShortcut, UseToMatch.HandleOnly));

                    if (proposeDsNode != null)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.Actual_shortcut_is_already_explored_under_another_node,
                            Caption = Localisation.RefreshNode,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Warning
                        });
                        OpenedForExploration.Remove(SelectedExplorerNode);
                        proposeDsNode.IsSelected = true;
                        proposeDsNode.IsExpanded = true;
                        return;
                    }
                }

                if (dsNode.LastChanged != project.ProjectModel.LastChanged)
                {
                    // A changed project is searched for the same file name and handles. If the
                    // shortcut is gone, its node is removed instead of refreshed.
                    var proposeDs = project.ProjectModel.Project.GetDataShortcutByHandlesAndFileName(dsNode.DataShortcut.Filename, dsNode.DataShortcut.HandleLow,
                        dsNode.DataShortcut.HandleHigh);

                    if (proposeDs == null)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            UpperText = Localisation.Data_Shortcut_is_already_not_existing_in_the_project,
                            Caption = Localisation.RefreshNode,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Warning
                        });

                        OpenedForExploration.Remove(SelectedExplorerNode);
                        return;
                    }

                    dsNode.RefreshNode(project.ProjectModel);
                }
            }
        }

        public bool RefreshExplorerNodeCmdCanExecute(object parameter)
        {
            return ExplorerView &&
                   SelectedExplorerNode != null &&
                   OpenedForExploration.Contains(SelectedExplorerNode);
        }

        public void SwitchViewCmdExecute(object parameter)
        {
            // Toggles between the project view and the explorer view.
            if (ProjectView)
                ExplorerView = true;
            else
                ProjectView = true;
        }

        public bool SwitchViewCmdCanExecute(object parameter)
        {
            return true;
        }

        public void ContentsCmdExecute(object parameter)
        {
            Dms.Provider.UI.DisplayHelpTopic(null);
        }

        public bool ContentsCmdCanExecute(object parameter)
        {
            return true;
        }

        public void AboutCmdExecute(object parameter)
        {
            Dms.Provider.UI.AboutDialog(Localisation.PWDSE);
        }

        public bool AboutCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// The repair command properties stay null until this runs. Each RelayCommand takes the
        /// CanExecute method first and the Execute method second.
        /// </summary>
        private void InitRepairCommands()
        {
            RemoveDuplicatesCmd = new RelayCommand(RemoveDuplicatesCmdCanExecute, RemoveDuplicatesCmdExecute);
            FindSourcesInFolderCmd = new RelayCommand(FindSourcesInFolderCmdCanExecute, FindSourcesInFolderCmdExecute);
            FindBestFitParentAlignmentsCmd = new RelayCommand(FindBestFitParentAlignmentsCmdCanExecute, FindBestFitParentAlignmentsCmdExecute);
            ResolveDuplicatedModelIdsCmd = new RelayCommand(ResolveDuplicatedModelIdsCmdCanExecute, ResolveDuplicatedModelIdsCmdExecute);
            ResolveMissingSetCmd = new RelayCommand(ResolveMissingSetCmdCanExecute, ResolveMissingSetCmdExecute);
            FixAllCmd = new RelayCommand(FixAllCmdCanExecute, FixAllCmdExecute);
        }

        public RelayCommand RemoveDuplicatesCmd { get; set; }
        public RelayCommand FindSourcesInFolderCmd { get; set; }
        public RelayCommand FindBestFitParentAlignmentsCmd { get; set; }
        public RelayCommand ResolveDuplicatedModelIdsCmd { get; set; }
        public RelayCommand ResolveMissingSetCmd { get; set; }
        public RelayCommand FixAllCmd { get; set; }

        public void RemoveDuplicatesCmdExecute(object parameter)
        {

            // A null parameter means the command came from the UI and works on the selection. Any
            // other value is used as the collection to process, and the report is suppressed.
            var selectedDatashortcuts = parameter == null
                ? SelectedDatashorts
                : parameter as IEnumerable<DatashortcutViewModel>;

            if (selectedDatashortcuts == null) return;

            // Duplicates share both name and AeccType, joined with a separator so that different
            // name and type pairs cannot produce the same key. Only groups with more than one
            // member are kept.
            var duplicates = selectedDatashortcuts
                .GroupBy(ds => ds.DataShortcut.Name + "|" + ds.DataShortcut.AeccType)
                .Where(g => g.Count() > 1)
                .ToList();

            var toDelete = new List<DatashortcutViewModel>();


            foreach (var group in duplicates)
            {
                // Members with children or usage are never queued. The others are queued, while
                // the lowest positive ModelId among them is tracked.
                var hasChildrenOrUsage = false;
                var minModelId = int.MaxValue;
                foreach (var dsvm in group)
                {
                    if (dsvm.HasChildren || dsvm.HaveUsage)
                    {
                        hasChildrenOrUsage = true;
                    }
                    else
                    {
                        toDelete.Add(dsvm);
                        if (dsvm.ModelId < minModelId && dsvm.ModelId > 0)
                            minModelId = dsvm.ModelId;
                    }
                }

                // When no member has children or usage, one survivor is spared: the one with the
                // lowest positive ModelId, or the first member when none is positive. For ids 0, 5
                // and 3, the member with 3 stays and the others are deleted.
                if (!hasChildrenOrUsage)
                {
                    toDelete.Remove(group.FirstOrDefault(ds => ds.ModelId == minModelId) ?? group.First());
                }
            }

            var hasBeenDeleted = false;
            if (toDelete.Any())
            {
                // Deletion always targets the selected node's project, and validation results are
                // reset afterwards so error lists refresh.
                hasBeenDeleted = DeleteDataShortcuts(SelectedNode.ProjectModel, toDelete);
                ResetValidationResults();
            }

            if (parameter == null)
            {
                // The report shows the queued count only when DeleteDataShortcuts returned true,
                // and 0 otherwise.
                MessageWindow.Show(new MvModel
                {
                    Caption = Localisation.ProjectEditorViewModel_RemoveDuplicatesCmdExecute_Remove_duplicates,
                    UpperText = string.Format(Localisation.ProjectEditorViewModel_RemoveDuplicatesCmdExecute_Removed__0__duplicates, hasBeenDeleted ? toDelete.Count : 0),
                    Buttons = System.Windows.MessageBoxButton.OK,
                    Image = System.Windows.MessageBoxImage.Information
                });
            }
        }

        public bool RemoveDuplicatesCmdCanExecute(object parameter)
        {
            if (SelectedDatashorts is null || SelectedDatashorts.Count == 0)
            {
                return false;
            }

            // Enabled when any selected shortcut has a NameRule error.
            return SelectedDatashorts.Any(ds => ds.Errors != null && ds.Errors.Any(er => er.Rule is NameRule));
        }

        public void FindSourcesInFolderCmdExecute(object parameter)
        {
            // Unlike RemoveDuplicates, the parameter is read as a List, so other collection types
            // give null and the command does nothing.
            var selectedDatashortcuts = parameter == null ? SelectedDatashorts : parameter as List<DatashortcutViewModel>;

            if (selectedDatashortcuts == null)
            {
                return;
            }

            // With no broken shortcut the command returns before any dialog is shown.
            if (!selectedDatashortcuts.Any(SourceFileValidationRule.IsShortcutBroken))
                return;
            // Broken shortcuts are counted across the whole project, before and after the search,
            // to report how many were restored.
            var backupCount = SelectedNode.ProjectModel.DataShortcutViewModels.Count(SourceFileValidationRule.IsShortcutBroken);
            var result = MessageWindow.Show(new MvModel
            {
                Caption = Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Find_source_documents,
                UpperText = Localisation.RebrowseWillBeWithoutValidation,
                LowerText = Localisation.Are_you_sure_you_want_to_rebrowse_without_drawing_validation_,
                Buttons = System.Windows.MessageBoxButton.YesNo,
                Image = System.Windows.MessageBoxImage.Warning
            });
            if (result != System.Windows.MessageBoxResult.Yes) return;

            var sourcesDir = DatasourceSessionSettings.LastUsedSourceDrawingFolder;
            if (Dms.Provider.UI.SelectFolder(
                    Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Select_Folder_to_search_for_source_documents, false, false, ref sourcesDir) !=
                DmsDialogResult.OK) return;

            Folder sourceFolder = new Folder(sourcesDir, Dms.Provider);
            foreach (var dsvm in selectedDatashortcuts)
            {
                if (SourceFileValidationRule.IsShortcutBroken(dsvm))
                {
                    // Shortcuts without a source path or file name cannot be searched for and are
                    // skipped.
                    if (string.IsNullOrEmpty(dsvm.DataShortcut.DWGRelPath)) continue;

                    var sourceName = System.IO.Path.GetFileName(dsvm.DataShortcut.DWGRelPath);
                    if (String.IsNullOrEmpty(sourceName)) continue;

                    List<string> found = new List<string>();
                    // The search runs under the chosen folder for the source file name with the
                    // literal "dms_deleted." removed, collecting matching ODMA ids in found.
                    sourceFolder.Search(sourceName.Replace("dms_deleted.", ""), found);
                    // Only a unique match is rebrowsed. Several matches are reported for the user
                    // to narrow the folder, and no match is passed over silently.
                    if (found.Count == 1)
                    {
                        RebrowseToOdmaid(SelectedNode.ProjectModel, dsvm, found.First(), true);
                        ResetValidationResults();
                    }
                    else if (found.Count > 1)
                    {
                        MessageWindow.Show(new MvModel
                        {
                            Caption = Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Find_source_documents,
                            UpperText = Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Several_documents_could_be_found_for_Data_Shortcut_,
                            DatashortcutList = new List<DataShortcut>(new[] { dsvm.DataShortcut }),
                            LowerText = Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Please__reduce_the_scope_of_source_documents_search_to_find_the_proper_document,
                            Buttons = System.Windows.MessageBoxButton.OK,
                            Image = System.Windows.MessageBoxImage.Information
                        });
                    }
                }
            }

            if (parameter == null)
            {
                // The restored count is the drop in broken shortcuts: 4 before and 1 after reports
                // 3.
                var currentBackupCount = SelectedNode.ProjectModel.DataShortcutViewModels.Count(SourceFileValidationRule.IsShortcutBroken);
                MessageWindow.Show(new MvModel
                {
                    Caption = Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Find_source_documents,
                    UpperText = string.Format(Localisation.ProjectEditorViewModel_FindSourcesInFolderCmdExecute_Sources_are_restored_for__0__Data_Shortcut_s_, backupCount - currentBackupCount),
                    Buttons = System.Windows.MessageBoxButton.OK,
                    Image = System.Windows.MessageBoxImage.Information
                });
            }
        }

        public bool FindSourcesInFolderCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null &&
                   SelectedDatashorts.Any(SourceFileValidationRule.IsShortcutBroken);
        }

        public void FindBestFitParentAlignmentsCmdExecute(object parameter)
        {
            var selectedDatashortcuts = parameter == null ? SelectedDatashorts : parameter as List<DatashortcutViewModel>;

            if (selectedDatashortcuts == null)
            {
                return;
            }

            // Unlike FindSources, broken parents are counted only within the processed list, both
            // before and after.
            var brokenCount = selectedDatashortcuts.Count(ParentAlignRule.IsShortcutBroken);

            foreach (var dsvm in selectedDatashortcuts)
            {

                if (ParentAlignRule.IsShortcutBroken(dsvm))
                {
                    // The parent is searched among the project's Alignments shortcuts by
                    // ParentAlignmentName. Only a single match is applied, and zero or several
                    // matches leave the shortcut unchanged.
                    var parentAlignments = dsvm.DataShortcut.Project.Items.Where(ds => ds.Name == dsvm.DataShortcut.ParentAlignmentName && ds.Type == DataShortcutType.Alignments).ToList();
                    if (parentAlignments.Count == 1)
                    {
                        var parentAlignment = parentAlignments.First();

                        // Shortcuts of the project that share a source with others and name the
                        // same parent alignment are reparented together with the broken one.
                        var hereditary = SelectedNode.ProjectModel.DataShortcutViewModels.Select(dsv => dsv.DataShortcut).GetDatashortcutsWithSameSource()
                            .Where(ds => ds.ParentAlignmentName == dsvm.DataShortcut.ParentAlignmentName).ToList();

                        hereditary.Add(dsvm.DataShortcut);
                        foreach (var ds in hereditary)
                        {
                            ds.SetParentBy(parentAlignment);
                        }
                        // The models of the reparented shortcuts and of the parent are updated,
                        // and the project is marked modified.
                        UpdateAffectedModels(hereditary);
                        UpdateAffectedModels(new List<DataShortcut> { parentAlignment });
                        SelectedNode.ProjectModel.IsModified = true;
                        ResetValidationResults();
                    }
                }
            }

            if (parameter == null)
            {
                var currentBackupCount = selectedDatashortcuts.Count(ParentAlignRule.IsShortcutBroken);
                MessageWindow.Show(new MvModel
                {
                    Caption = Localisation.ProjectEditorViewModel_FindBestFitParentAlignmentsCmdExecute_Find_best_fit_alignments,
                    UpperText = string.Format(Localisation.ProjectEditorViewModel_FindBestFitParentAlignmentsCmdExecute_Parent_is_alignment_is_restotred_for__0__Data_Shortcut_s_, brokenCount - currentBackupCount),
                    Buttons = System.Windows.MessageBoxButton.OK,
                    Image = System.Windows.MessageBoxImage.Information
                });
            }
        }

        public bool FindBestFitParentAlignmentsCmdCanExecute(object parameter)
        {
            if (SelectedDatashorts is null || SelectedDatashorts.Count == 0)
            {
                return false;
            }

            // Enabled when any selected shortcut has a ParentAlignRule error.
            return SelectedDatashorts.Any(ds => ds.Errors != null && ds.Errors.Any(er => er.Rule is ParentAlignRule));
        }

        public void FixAllCmdExecute(object parameter)
        {
            // ValidateOnOpen is forced on during the repairs and restored to its previous value
            // afterwards.
            var prevSetting = ValidateOnOpen;
            ValidateOnOpen = true;

            // Errors are counted before the repairs and again after them. With 10 before and 3
            // after, the report says 7 issues were resolved.
            var todo = SelectedNode.ProjectModel.DataShortcutViewModels.Sum(er => er.Errors.Count);

            // Each repair gets the whole project's shortcut view models as parameter, so no repair
            // shows its own report. Duplicate removal runs both first and last.
            RemoveDuplicatesCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);
            FindSourcesInFolderCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);
            FindBestFitParentAlignmentsCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);
            ResolveDuplicatedModelIdsCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);
            ResolveMissingSetCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);
            RemoveDuplicatesCmdExecute(SelectedNode.ProjectModel.DataShortcutViewModels);

            var current = SelectedNode.ProjectModel.DataShortcutViewModels.Sum(er => er.Errors.Count);

            ValidateOnOpen = prevSetting;
            MessageWindow.Show(new MvModel
            {
                Caption = Localisation.ProjectEditorViewModel_FixAllCmdExecute_Repair,
                UpperText = string.Format(Localisation.ProjectEditorViewModel_FixAllCmdExecute_Automated_repair_complected__resolved__0__issues, todo - current),
                Buttons = System.Windows.MessageBoxButton.OK,
                Image = System.Windows.MessageBoxImage.Information
            });
        }

        public bool FixAllCmdCanExecute(object parameter)
        {
            if (SelectedNode == null)
            {
                return false;
            }
            // Enabled when the selected node's project has any shortcut with errors.
            return SelectedNode.ProjectModel.DataShortcutViewModels.Any(d => d.HasErrors);
        }



        #endregion
    }
}
