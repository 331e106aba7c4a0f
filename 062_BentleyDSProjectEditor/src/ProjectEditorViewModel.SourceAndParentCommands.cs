/*
 * Backs the project editor's commands, each run against the current grid selection
 * (SelectedDatashorts) inside the project of SelectedNode. Most regions pair an Execute handler
 * with a CanExecute check. Copy source and set parent change data shortcuts and their parent–child
 * links, then call UpdateAffectedModels and mark the project modified. The other commands move the
 * grid selection, open dialogs, clear the exchange list or rebuild exploration tree nodes. The
 * report helpers wire three relay commands and pick where a report is saved: a DMS document first,
 * then a local file if the DMS dialog is cancelled.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using CivilDataShortcut;
using Microsoft.Win32;
using MessageBox = System.Windows.MessageBox;

namespace Bentley.DSProjectEditor
{   
    public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
    {       
        #region Copy Source Command
        /// <summary>
        /// Copies the source drawing of every selected shortcut into a chosen folder. It may first
        /// add shortcuts that share the same source, then warns about children that are not
        /// selected. Children of each copied shortcut are re-pointed to it. Failures are collected
        /// and reported after the wait cursor is gone.
        /// </summary>
        public void CopySourceCmdExecute(object parameter)
        {
            // The folder is passed by ref, so the dialog starts at the last used folder and
            // returns the chosen one in the same variable. Any result other than OK aborts before
            // anything changes.
            var path = DatasourceSessionSettings.LastUsedSourceDrawingFolder;
            if (Dms.Provider.UI.SelectFolder(Localisation.Select_Destination_Folder, true, false, ref path) != DmsApi.DmsDialogResult.OK)
                return;

            // Keyed by Guid so that shortcuts added later are not added twice. ToDictionary throws
            // if two selected items share a Guid.
            var selectedShorts = SelectedDatashorts.ToDictionary(ds => ds.DataShortcut.Guid, ds => ds);

            var similarDataShortcuts = SelectedDatashorts.Select(d => d.DataShortcut).GetDatashortcutsWithSameSource().ToList();
            // The prompt appears only when other shortcuts share a source. Answering No does not
            // cancel the copy; it only keeps the set to the original selection. The dialog shows a
            // Distinct list, while the loop below uses the full list and relies on ContainsKey to
            // skip repeats.
            if (similarDataShortcuts.Any() && MessageWindow.Show(
                                                    new MvModel
                                                    {
                                                        Caption = Localisation.Copy_source,
                                                        UpperText = Localisation.Other_Data_Shortcut_s__,
                                                        DatashortcutList = similarDataShortcuts.Distinct().ToList(),
                                                        LowerText = Localisation.AreUsingTheSameSource,
                                                        Buttons = MessageBoxButton.YesNo,
                                                        Image = MessageBoxImage.Question
                                                    })
                                                == MessageBoxResult.Yes)
            {
                foreach (var similarDs in similarDataShortcuts)
                    if (!selectedShorts.ContainsKey(similarDs.Guid))
                        selectedShorts.Add(similarDs.Guid, new DatashortcutViewModel(similarDs, SelectedNode.ProjectModel.Project.Items.ToList(), SelectedNode.ProjectModel));
            }                                                

            // The confirmation is asked only if some child is outside the copy set. For example,
            // selecting A with child B also selected gives no prompt, but if A has an unselected
            // child C, the prompt appears. No aborts the whole command.
            var allChildrenDatashortcuts = selectedShorts.Values.Select(dsvm => dsvm.DataShortcut).GetChildrenDatashortcut();
            if (allChildrenDatashortcuts.Except(selectedShorts.Values.Select(dsvm => dsvm.DataShortcut)).Any())
            {
                if (MessageWindow.Show(new MvModel
                                       {
                                           Caption = Localisation.Copy_source,
                                           UpperText = Localisation.The_Data_Shortcut_s__,
                                           DatashortcutList = allChildrenDatashortcuts,
                                           LowerText = Localisation.WillBeAffectedBeauseUsingSel,
                                           Buttons = MessageBoxButton.YesNo,
                                           Image = MessageBoxImage.Question
                                       }) == MessageBoxResult.No)
                    return;
            }

            // Kept outside the using block so the error message is shown after the wait cursor is
            // released.
            var notCopiedDatashortcuts = new List<DataShortcut>();

            using (new WaitCursor())
            {
                // One dictionary is passed to every CopySourceFileToFolder call, so all copies in
                // this run share it.
                var copiedFiles = new Dictionary<string, string>();
                var affectedDatashortcuts = new List<DataShortcut>();

                foreach (var dsvm in selectedShorts.Values)
                {
                    // Children are read before the copy. If the copy succeeds, SetParentBy
                    // re-points them to the copied shortcut, and they join the affected list so
                    // their models are refreshed too.
                    var childrenDs = dsvm.DataShortcut.GetChildrenDatashortcut();
                    if (CopySourceFileToFolder(SelectedNode.ProjectModel, dsvm.DataShortcut, path, copiedFiles))
                    {
                        affectedDatashortcuts.Add(dsvm.DataShortcut);
                        if (childrenDs.Any())
                        {
                            childrenDs.SetParentBy(dsvm.DataShortcut);
                            affectedDatashortcuts.AddRange(childrenDs);
                        }
                    }
                    else
                    {
                        notCopiedDatashortcuts.Add(dsvm.DataShortcut);
                    }
                }

                // Models are refreshed and the project marked modified only when at least one copy
                // succeeded. If every copy failed, the project stays unmodified.
                if (affectedDatashortcuts.Any())
                {
                    UpdateAffectedModels(affectedDatashortcuts);
                    SelectedNode.ProjectModel.IsModified = true;
                }
            }

            if (notCopiedDatashortcuts.Any())
                MessageWindow.Show(
                                   new MvModel
                                   {
                                       Caption = Localisation.Copy_source,
                                       UpperText = Localisation.The_Data_Shortcut_s__,
                                       DatashortcutList = notCopiedDatashortcuts,
                                       LowerText = Localisation.Are_failed_to_Copy_Source,
                                       Buttons = MessageBoxButton.OK,
                                       Image = MessageBoxImage.Error
                                   });

            // The folder is remembered whenever the folder dialog returned OK and the children
            // prompt was not refused, even if some copies failed.
            DatasourceSessionSettings.LastUsedSourceDrawingFolder = path;
        }

        /// <summary>
        /// Enabled only for a non-empty selection in a writable project where every selected source
        /// moniker starts with "pw:". One local path makes the whole selection ineligible.
        /// </summary>
        public bool CopySourceCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null
                   && SelectedDatashorts.Any()
                   && 
                   !SelectedNode.ProjectModel.IsReadOnly
                   &&
                   SelectedDatashorts.All(ds => ds.SourceMoniker.StartsWith(@"pw:"));
        }
        #endregion                        

        #region Show source in Browser Command
        /// <summary>
        /// Uses the first selected item only. CanExecute guarantees exactly one selection with a
        /// non-empty ReferenceODMAID.
        /// </summary>
        public void ShowSrcInBrowserCmdExecute(object parameter)
        {
            Dms.Provider.Document.ShowInBrowser(SelectedDatashorts[0].DataShortcut.ReferenceODMAID);
        }

        public bool ShowSrcInBrowserCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null
                && SelectedDatashorts.Count == 1
                && !string.IsNullOrEmpty(SelectedDatashorts[0].DataShortcut.ReferenceODMAID);
        }
        #endregion

        #region Rename Command
        /// <summary>
        /// With nothing selected, preselects every shortcut in the project that has no usage and no
        /// Error-severity entry before opening the dialog. Shortcuts whose Errors is null are
        /// excluded here. If none qualify, the dialog is not shown.
        /// </summary>
        public void RenameDlgCmdExecute(object parameter)
        {
            if (SelectedDatashorts == null || !SelectedDatashorts.Any())
            {
                var availables = SelectedNode.ProjectModel.DataShortcutViewModels
                                                .Where(d => !d.HaveUsage
                                                            && d.Errors != null
                                                            && d.Errors.All(e => e.ErrorSeverity != ErrorSeverity.Error)).ToList();
                if (!availables.Any())
                    return;

                Datagrid.SetSelectedItems(availables);
            }

            RenameDialog.ShowDialog(this);
        }

        /// <summary>
        /// With an empty selection, the command is enabled if any shortcut in the project meets the
        /// preselection rule used by the Execute handler. With a selection, every selected item
        /// must have no Error-severity entry and no usage; null Errors counts as error-free here.
        /// For example, two selected items where one has only warnings give true, but any item with
        /// HaveUsage gives false.
        /// </summary>
        public bool RenameDlgCmdCanExecute(object parameter)
        {
            if (SelectedNode == null || SelectedNode.ProjectModel.IsReadOnly)
                return false;

            if (SelectedDatashorts == null || !SelectedDatashorts.Any())
            {
                return SelectedNode.ProjectModel.DataShortcutViewModels
                                    .Any(d => !d.HaveUsage
                                              && d.Errors != null
                                              && d.Errors.All(e => e.ErrorSeverity != ErrorSeverity.Error));
            }

            if (SelectedDatashorts.Count(d => d.Errors != null &&
                                              d.Errors.Any(e => e.ErrorSeverity == ErrorSeverity.Error)) == 0)
                return SelectedDatashorts.Count(d => d.HaveUsage) == 0;

            return false;
        }
        #endregion	

        #region Show Parent Alignment Command
        /// <summary>
        /// Looks up the parent of the single selected shortcut and shows an error if there is none.
        /// Otherwise it switches SelectedNode to the opened project that owns the parent, then
        /// selects and scrolls to the parent's row.
        /// </summary>
        public void ShowParentAlignmentCmdExecute(object parameter)
        {
            var parentDatashort = SelectedDatashorts[0].DataShortcut.GetParent();
            if (parentDatashort == null)
            {
                MessageWindow.Show(new MvModel
                                   {
                                       Caption = Localisation.Show_Parent_Alignment,
                                       UpperText = Localisation.Parent_Alignment_does_not_exist,                                       
                                       Buttons = MessageBoxButton.OK,
                                       Image = MessageBoxImage.Error
                                   });
                return;
            }

            // FirstOrDefault yields null when the parent's project is not among the opened
            // projects, and that null is assigned as is.
            SelectedNode = OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == parentDatashort.Project);
            var dsvm = DatashortcutList.FirstOrDefault(vm => vm.DataShortcut == parentDatashort);            
            // If no row in DatashortcutList wraps the parent, the grid selection is left
            // unchanged.
            if (dsvm != null)
            {
                Datagrid.SelectedItem = dsvm;
                Datagrid.ScrollIntoView(dsvm);
            }            
        }

        public bool ShowParentAlignmentCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null
                   && SelectedDatashorts.Count == 1
                   && SelectedDatashorts[0].HaveParentAlignment;
        }
        #endregion	

        #region Prefix/Suffix Command
        /// <summary>
        /// Follows the rename command step by step: an empty selection is replaced by the eligible
        /// shortcuts before the prefix/suffix dialog opens.
        /// </summary>
        public void PreffixSuffixCmdExecute(object parameter)
        {
            if (SelectedDatashorts == null || !SelectedDatashorts.Any())
            {
                var availables = SelectedNode.ProjectModel.DataShortcutViewModels
                                                .Where(d => !d.HaveUsage
                                                            && d.Errors != null
                                                            && d.Errors.All(e => e.ErrorSeverity != ErrorSeverity.Error)).ToList();
                if (!availables.Any())
                    return;

                Datagrid.SetSelectedItems(availables);
            }

            PrefixSuffixDialog.ShowDialog(this);
        }

        /// <summary>
        /// Uses the same rules as RenameDlgCmdCanExecute, so both commands are enabled for the same
        /// selections.
        /// </summary>
        public bool PreffixSuffixCmdCanExecute(object parameter)
        {
            if (SelectedNode == null || SelectedNode.ProjectModel.IsReadOnly)
                return false;

            if (SelectedDatashorts == null || !SelectedDatashorts.Any())
            {
                return SelectedNode.ProjectModel.DataShortcutViewModels
                                    .Any(d => !d.HaveUsage
                                              && d.Errors != null
                                              && d.Errors.All(e => e.ErrorSeverity != ErrorSeverity.Error));
            }

            if (SelectedDatashorts.Count(d => d.Errors != null &&
                                              d.Errors.Any(e => e.ErrorSeverity == ErrorSeverity.Error)) == 0)
                return SelectedDatashorts.Count(d => d.HaveUsage) == 0;

            return false;
        }
        #endregion	

        #region Clean Clipboard Command
        /// <summary>
        /// Clears the exchange list in place, so change notifications are raised for both the
        /// collection and HaveExchangeDatashorts. This command's CanExecute is then re-queried,
        /// which disables it.
        /// </summary>
        public void CleanClipboardCmdExecute(object parameter)
        {
            ExchangeDatashorts.Clear();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
            CleanClipboardCmd.RaiseCanExecuteChanged();
        }

        public bool CleanClipboardCmdCanExecute(object parameter)
        {
            return ExchangeDatashorts != null && ExchangeDatashorts.Any();
        }
        #endregion	

        #region Open Xml File Command
        public void OpenXmlCmdExecute(object parameter)
        {
            // Process.Start with a file path opens the XML file in its shell-associated
            // application.
            System.Diagnostics.Process.Start(SelectedDatashorts[0].DataShortcut.XmlFilename);
        }

        public bool OpenXmlCmdCanExecute(object parameter)
        {
            // Requires only a single selection; XmlFilename itself is not checked.
            return
                SelectedDatashorts != null
                && SelectedDatashorts.Count == 1;
        }
        #endregion	

        #region Select Children Command
        /// <summary>
        /// Switches to the project owning the selected shortcut and selects the rows of its
        /// children. Scrolling to the last child and then the first brings their range into view
        /// before row containers are looked up. Rows with no generated container are left
        /// unselected.
        /// </summary>
        public void SelectChildrenCmdExecute(object parameter)
        {
            var selecteddsvm = SelectedDatashorts[0];
            SelectedNode = OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == selecteddsvm.DataShortcut.Project);
            var children = GetViewModels(selecteddsvm.DataShortcut.GetChildrenDatashortcut()).ToList();
            if (children.Any())
            {
                // Clearing SelectedItem first makes the children the only selected rows.
                Datagrid.SelectedItem = null;
                Datagrid.ScrollIntoView(children.Last());
                Datagrid.ScrollIntoView(children.First());

                foreach (var dsvm in children)
                {
                    if (Datagrid.ItemContainerGenerator.ContainerFromItem(dsvm) is DataGridRow dataGridRow)
                        dataGridRow.IsSelected = true;
                }
            }
        }

        public bool SelectChildrenCmdCanExecute(object parameter)
        {
            return
                SelectedDatashorts != null
                && SelectedDatashorts.Count == 1
                && SelectedDatashorts[0].HasChildren;
        }
        #endregion	

        #region Show Shortcut Usages Command
        public void ShowShortcutUsagesCmdExecute(object parameter)
        {
            // The collector scans every opened project, not only the selected one. Unused
            // shortcuts are included when any selected item has no usage. The relations window is
            // modal and owned by the main window.
            var relationVm = new DatashortcutRelationsViewModel(new DependencyCollector(OpenedProjects.Select(p => p.ProjectModel))
                                                                {
                                                                    RootDatashortcuts = SelectedDatashorts.Select(ds => ds.DataShortcut).ToList(),
                                                                    IncludeNotUsedShortcuts = SelectedDatashorts.Any(ds => !ds.HaveUsage)
                                                                });
            var referenceView = new ReferenceViewWindow(relationVm)
            {
                Owner = Application.Current.MainWindow
            };
            referenceView.ShowDialog();
        }

        public bool ShowShortcutUsagesCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null && SelectedDatashorts.Any();
        }
        #endregion	

        #region Explore Shortcut Usages Command
        /// <summary>
        /// For each selected shortcut, an existing exploration node is reused if one wraps the same
        /// object. Failing that, it reuses a node from the same project ODMAID that IsMatching
        /// accepts. A node is kept only if its LastChanged equals that of the selected project
        /// model; otherwise it is removed and replaced by a fresh expanded, selected node.
        /// </summary>
        public void ExploreShortcutsUsagesCmdExecute(object parameter)
        {
            foreach (var dsvm in SelectedDatashorts)
            {
                var existNode = OpenedForExploration.OfType<DataShortcutTreeNodeView>()
                                                      .FirstOrDefault(node => node.DataShortcut == dsvm.DataShortcut);

                if (existNode == null)
                    existNode = OpenedForExploration.OfType<DataShortcutTreeNodeView>()
                                                        .FirstOrDefault(node => node.DataShortcut.Project.ODMAID == dsvm.DataShortcut.Project.ODMAID
                                                                                && node.DataShortcut.IsMatching(dsvm.DataShortcut));

                if (existNode != null)
                {
                    if (existNode.LastChanged == SelectedNode.ProjectModel.LastChanged)
                    {
                        existNode.IsSelected = true;
                        existNode.IsExpanded = true;
                        ExplorerView = true;
                        continue;
                    }

                    OpenedForExploration.Remove(existNode);
                }
                OpenedForExploration.Add(new DataShortcutTreeNodeView(this, dsvm.DataShortcut) { IsExpanded = true, IsSelected = true });
            }

            // Switches to the explorer view after the loop, whether nodes were reused or created.
            ExplorerView = true;
        }

        public bool ExploreShortcutsUsagesCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null && SelectedDatashorts.Any();
        }
        #endregion	

        #region Validate Command
        /// <summary>
        /// Validates the project first, then each shortcut view model, and finally resets the
        /// displayed results, all under a wait cursor.
        /// </summary>
        public void ValidateShortcutsCmdExecute(object parameter)
        {
            using (new WaitCursor())
            {
                SelectedNode.ProjectModel.Validate();
                foreach (var datashort in DatashortcutList)
                {
                    datashort.Validate();
                }

                ResetValidationResults();
            }
        }

        public bool ValidateShortcutsCmdCanExecute(object parameter)
        {
            return DatashortcutList != null && DatashortcutList.Count > 0;
        }
        #endregion

        #region Set Parent
        /// <summary>
        /// Enabled only when every selected item has an error from ParentAlignRule and all share
        /// the same non-empty ParentAlignmentName. For example, names "X" and "X" give true; "X"
        /// and an empty name give false, as do "X" and "Y".
        /// </summary>
        public bool SetParentShortcutCmdCanExecute(object parameter)
        {
            if (SelectedDatashorts == null || SelectedDatashorts.Count == 0)
                return false;

            if (SelectedDatashorts.All(ds => ds.Errors != null && ds.Errors.Any(er => er.Rule is ParentAlignRule)))
            {                
                var firstName = SelectedDatashorts.Select(ds => ds.DataShortcut.ParentAlignmentName).FirstOrDefault();
                if (string.IsNullOrEmpty(firstName))
                    return false;

                return SelectedDatashorts.All(ds=>ds.DataShortcut.ParentAlignmentName == firstName);
            }
            return false;
        }

        /// <summary>
        /// Proposes a parent alignment found by name in the first shortcut's project: Yes accepts
        /// it, No opens the picker and Cancel aborts. A chosen parent with a usable source is
        /// applied to the selection and to same-source shortcuts expecting the same parent name.
        /// </summary>
        public void SetParentShortcutCmdExecute(object parameter)
        {
            var allSelectedDs = SelectedDatashorts.Select(ds => ds.DataShortcut).ToList();

            var firstDs = allSelectedDs.FirstOrDefault();
            if (firstDs == null)
                return;

            // The guess matches an item of type Alignments whose Name equals the first shortcut's
            // ParentAlignmentName. Only the first selected shortcut drives the search; CanExecute
            // ensures all share that name.
            var foundParent = firstDs.Project.Items.FirstOrDefault(ds =>
                                                ds.Name == firstDs.ParentAlignmentName
                                                && ds.Type == DataShortcutType.Alignments);

            var showSelectDialog = true;
            if (foundParent != null)
            {
                var result = MessageWindow.Show(new MvModel
                                                {
                                                    Caption = Localisation.Set_parent_alignment,
                                                    UpperText = Localisation.Found_alignment_that_looks_fit_to_this_Data_Shortcut,
                                                    DatashortcutList = new List<DataShortcut>() { foundParent },
                                                    LowerText = Localisation.Do_you_want_to_set_this_Data_Shortcut_as_parent_,                                                    
                                                    Buttons = MessageBoxButton.YesNoCancel,
                                                    Image = MessageBoxImage.Question
                                                });

                if (result == MessageBoxResult.Cancel)
                    return;

                if (result == MessageBoxResult.Yes)
                    showSelectDialog = false;
            }

            if (showSelectDialog)
            {
                // The picker lists alignments in the same project whose file name matches the
                // first shortcut's file name, or whose Name matches the expected parent name, with
                // the guess preselected (possibly null).
                var vm = new SelectParentAlignmentViewModel
                {
                    AvailableAlignments = firstDs.Project.Items.Where(ds =>
                                                                          ds.Type ==
                                                                          DataShortcutType.Alignments &&
                                                                          (Path.GetFileName(ds.Filename) == Path.GetFileName(firstDs.Filename)
                                                                           || ds.Name == firstDs.ParentAlignmentName)
                                         ).ToList(),
                    SelectedAlignement = foundParent
                };
                // A dialog result other than true leaves foundParent null, so nothing is changed.
                foundParent = new SelectParentAlignmentWindow
                {
                    Owner = Application.Current.MainWindow,
                    SelectParentAlignmentViewModel = vm
                }.ShowDialog() == true
                    ? vm.SelectedAlignement
                    : null;
            }

            if (foundParent != null)
            {
                // The parent needs both a Filename and a DWGRelPath; otherwise an error is shown
                // and no link is set.
                if (string.IsNullOrEmpty(foundParent.Filename) || string.IsNullOrEmpty(foundParent.DWGRelPath))
                {
                    MessageWindow.Show(new MvModel
                                        {
                                            Caption = Localisation.Set_parent_alignment,
                                            UpperText = Localisation.The_parent_alignment_,
                                            DatashortcutList = new List<DataShortcut>() { foundParent },
                                            LowerText = Localisation.Has_incorrect_source,                                            
                                            Buttons = MessageBoxButton.OK,
                                            Image = MessageBoxImage.Error
                                        });
                    return;
                }

                // we want to catch also other datashortcut that has same source as selected
                var affectedDatashort = allSelectedDs.GetDatashortcutsWithSameSource()
                                                                            .Where(ds => ds.ParentAlignmentName == firstDs.ParentAlignmentName)
                                                                            .ToList();

                // The selected shortcuts are added after the filtered same-source ones, so they
                // are always re-parented whatever the filter kept.
                affectedDatashort.AddRange(allSelectedDs);

                foreach (var dataShortcut in affectedDatashort)
                    dataShortcut.SetParentBy(foundParent);                                

                UpdateAffectedModels(affectedDatashort);
                // The parent's own model is refreshed too, since links now point to it.
                UpdateAffectedModels(new List<DataShortcut> { foundParent });

                // Always true here, because allSelectedDs holds at least firstDs and was added
                // above.
                if (affectedDatashort.Any())
                {
                    SelectedNode.ProjectModel.IsModified = true;

                    MessageWindow.Show(new MvModel
                                        {
                                            Caption = Localisation.Set_parent_alignment,
                                            UpperText = Localisation.Parent_alignment_was_set_for__,
                                            DatashortcutList = affectedDatashort,                                            
                                            Buttons = MessageBoxButton.OK,
                                            Image = MessageBoxImage.Information
                                        });
                }
            }
        }
        #endregion

        #region Reports
        private void InitReportCommands()
        {
            // RelayCommand takes the CanExecute delegate first and the Execute delegate second, as
            // in each of these three calls.
            ProjectContentReportCmd = new RelayCommand(ProjectContentReportCmdCanExecute, ProjectContentReportCmdExecute);
            ProjectsContentReportCmd = new RelayCommand(ProjectsContentReportCmdCanExecute, ProjectsContentReportCmdExecute);
            IssuesReportCmd = new RelayCommand(IssuesReportCmdCanExecute, IssuesReportCmdExecute);
        }

        public RelayCommand ProjectContentReportCmd { get; set; }
        public RelayCommand ProjectsContentReportCmd { get; set; }
        public RelayCommand IssuesReportCmd { get; set; }

        /// <summary>
        /// Builds the default name from reportType plus the localized report word and offers an
        /// xlsx DMS save dialog in the project's document folder. OK returns the saved document's
        /// working-directory path and its ODMA id. Cancel falls back to a local save dialog, which
        /// returns a plain file path with an empty id. Any other result, or cancelling the local
        /// dialog, returns null.
        /// </summary>
        private string SelectReportDestination( string reportType, out string odmaid)
        {
            // Set up front so every return path, including the local and null ones, leaves the out
            // value as an empty string.
            odmaid = "";
            var reportName = reportType + Localisation.Report;
            var dialog = new DmsApi.Dialogs.SaveDocumentDialog(Dms.Provider)
            {
                AllowLocal = true,
                AllowDSSwitch = true,
                DefaultFormat = DmsApi.SaveFormat.FromExtension(".xlsx"),
                Folder = SelectedNode.ProjectModel.Document.Folder,                
                Name = reportName,                
            };

            var result = dialog.ShowDialog();
            if (result == DmsApi.DmsDialogResult.OK)
            {
                odmaid = dialog.SavedDocument.OdmaId;
                return dialog.SavedDocument.WorkDirFilePath;
            }
            if (result == DmsApi.DmsDialogResult.Cancel)
            {
                var localSaveFileDialog = new SaveFileDialog
                                          {
                                              FileName = reportName,
                                              DefaultExt = ".xlsx",
                                              Filter = Localisation.Excel_documents + " (.xlsx)|*.xlsx"
                                          };

                if (localSaveFileDialog.ShowDialog() == true)
                    return localSaveFileDialog.FileName;
            }
            return null;
        }

        #endregion
    }
}
