/*
 * Implements the data-shortcut grid commands of the project editor: repairing duplicated or
 * missing model ids, repairing shortcuts whose set lost its source document, searching the list,
 * re-browsing a shortcut to another source drawing, and deleting shortcuts. InitShortcutCommands
 * builds the command objects, each pairing a CanExecute predicate that reads SelectedDatashorts
 * and SelectedNode with an Execute handler. Handlers that change data mark the project model
 * modified and refresh the shortcut view models and cached validation results. Duplicate-id repair
 * hands the shortcuts it touched to the missing-set repair as an explicit parameter, so that inner
 * pass shows no summary message. Master documents rewritten by the duplicate-id repair are checked
 * out through Dms.Provider and are unlocked and closed before it returns.
 */
using CivilDataShortcut;
using DmsApi;
using DmsApi.Dialogs;
using DmsApi.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor
{
  public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
    {     
    #region DataGrid

        /// <summary>
        /// With a null parameter the current selection is repaired and a summary is shown;
        /// otherwise the parameter must be a List&lt;DatashortcutViewModel&gt;, and any other type
        /// makes the as-cast yield null so nothing happens.
        /// </summary>
        public void ResolveDuplicatedModelIdsCmdExecute(object parameter)
        {

            var dsToResolve = parameter == null ? SelectedDatashorts : parameter as List<DatashortcutViewModel>;
            if (dsToResolve == null)
            {
                return;
            }
            var haveChanges = false;
            bool haveRebrowsedSets=false;
            //generate new model id for shortcuts without model id
            foreach (var ds in dsToResolve)
            {
                // Shortcuts with no valid id (zero or negative) are numbered first, so they do not
                // all land in one duplicate group; three shortcuts with ModelId 0 would otherwise
                // form a single group of three.
                if (ds.DataShortcut.ModelId <= 0)
                {
                    ds.DataShortcut.Project.AssignNewModelId(ds.DataShortcut);
                    haveChanges = true;
                }
            }

            var resolvedCount = 0;
            // Only ids shared by two or more shortcuts form a group; for ids 5, 5 and 7 one group
            // with id 5 results and the shortcut with id 7 is left alone.
            var duplicationGroups = dsToResolve.GroupBy(ds => ds.DataShortcut.ModelId).Where(g => g.Count() > 1).ToList();
            // Keyed by ODMA id, shared across all groups, so a master already checked out for an
            // earlier group is reused rather than opened again; every entry is unlocked and closed
            // after the loop.
            var checkedOutDocs = new Dictionary<string, string>();
            var resolvedDatashortcuts = new List<DatashortcutViewModel>();
            string localPath = null;
            bool openedReadOnly = false;

            foreach (var group in duplicationGroups)
            {
                // Shortcuts without usage can be renumbered freely; those with usage are
                // referenced from master documents, whose references must be rewritten when their
                // id changes.
                var lookAlikeShortcuts = group.Where(ds => !ds.HaveUsage).ToList();
                var usageShortcuts = group.Where(ds => ds.HaveUsage).ToList();

                // When no member has usage, the first keeps the id and the rest are renumbered;
                // for a group of three, two get new ids and resolvedCount rises by 2. The kept one
                // is still queued for the missing-set pass. When some members have usage, every
                // look-alike is renumbered so the id stays with a used shortcut.
                if (group.Count() == lookAlikeShortcuts.Count)
                {
                    if (lookAlikeShortcuts.Count > 1)
                    {
                        var firstLookAlike = lookAlikeShortcuts.First();
                        resolvedDatashortcuts.Add(firstLookAlike);
                    }

                    lookAlikeShortcuts.Remove(lookAlikeShortcuts.First());
                }

                foreach (var ds in lookAlikeShortcuts)
                {
                    ds.DataShortcut.Project.AssignNewModelId(ds.DataShortcut);
                    ++resolvedCount;
                    resolvedDatashortcuts.Add(ds);
                    haveChanges = true;
                }

                // A single used shortcut simply keeps the id once the look-alikes are moved off;
                // two or more need the user to decide which master references go to which
                // shortcut.
                if (usageShortcuts.Count > 1)
                {
                    var conflictResolutionViewModel = new ConflictResolutionViewModel(usageShortcuts);
                    // If the dialog is not confirmed the group is left as it was and the loop
                    // moves on.
                    if (ModelIdDuplicationResolveWindow.ShowDialog(conflictResolutionViewModel))
                    {
                        var groupDocs = new List<string>();
                        foreach (var odmaid in conflictResolutionViewModel.Masters.Select(mv => mv.Odmaid))
                        {
                            if (checkedOutDocs.ContainsKey(odmaid))
                            {
                                groupDocs.Add(odmaid);
                            }
                            else if (Dms.Provider.Document.Open(odmaid, OpenDocumentMode.ReadWrite, out localPath, out openedReadOnly) ||
                                     Dms.Provider.Document.Open(odmaid, OpenDocumentMode.ReadWrite, out localPath, out openedReadOnly))
                            {
                                // A document that opens but is not checked out to the current user
                                // is closed with revert and left out of groupDocs, which makes the
                                // count check below fail.
                                if (Dms.Provider.DocumentInfo.GetIsOutToMe(odmaid))
                                {
                                    groupDocs.Add(odmaid);
                                    checkedOutDocs.Add(odmaid, odmaid);
                                }
                                else
                                {
                                    Dms.Provider.Document.Close(odmaid, CloseDocumentMode.CloseWithRevert);
                                }
                            }
                        }

                        // All-or-nothing per group: unless every master was secured, the masters
                        // gathered for this group are freed, closed and dropped from
                        // checkedOutDocs, an error is shown, and no ids in this group change.
                        if (groupDocs.Count != conflictResolutionViewModel.Masters.Count)
                        {
                            foreach (var odmaid in groupDocs)
                            {
                                Dms.Provider.Document.Free(odmaid);
                                Dms.Provider.Document.Close(odmaid, CloseDocumentMode.CloseWithRevert);
                                checkedOutDocs.Remove(odmaid);
                            }

                            MessageWindow.Show(new MvModel
                                { Caption = Localisation.ProjectEditorViewModel_ResolveDuplicatedModelIdsCmdExecute_Resolve_Model_Id_duplication,
                                    UpperText =
                                        Localisation
                                            .ProjectEditorViewModel_ResolveDuplicatedModelIdsCmdExecute_Cannot_check_out_all_the_required_master_documents_to_update_set,
                                    Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Error
                                });
                        }
                        else
                        {
                            // The first used shortcut keeps the shared id; each other one gets a
                            // new id before the references are rewritten, so the ids read below
                            // are already the new ones.
                            var dsForResolve = usageShortcuts.First();
                            usageShortcuts.Remove(dsForResolve);
                            foreach (var ds in usageShortcuts)
                            {
                                ds.DataShortcut.Project.AssignNewModelId(ds.DataShortcut);
                                resolvedDatashortcuts.Add(ds);
                                ++resolvedCount;
                            }

                            // RefInfos and SelectedDataShorts are read as parallel lists by the
                            // same index, so SelectedDataShorts needs at least as many entries;
                            // each reference takes the model id of the shortcut the user picked
                            // and is replaced by removing it by element id and adding it again,
                            // then the master is saved locally.
                            foreach (var mv in conflictResolutionViewModel.Masters)
                            {
                                for (var i = 0; i < mv.RefInfos.Count; i++)
                                {
                                    var selectedDataShort = mv.SelectedDataShorts[i];
                                    var refInfo = mv.RefInfos[i];
                                    refInfo.ModelId = selectedDataShort.DataShortcut.ModelId;
                                    Dms.Provider.References.Remove(mv.Odmaid, refInfo.ElementID);
                                    Dms.Provider.References.Add(mv.Odmaid, refInfo);
                                }

                                Dms.Provider.Document.SaveLocally(mv.Odmaid);
                            }

                            haveChanges = true;
                            haveRebrowsedSets = true;
                        }
                    }
                }
            }

            // Saving happened per master above; here each master still held is unlocked and closed
            // with revert.
            foreach (var odmaid in checkedOutDocs.Keys)
            {
                Dms.Provider.Document.UnLock(odmaid, true);
                Dms.Provider.Document.Close(odmaid, CloseDocumentMode.CloseWithRevert);
            }

            // Set only when master references were rewritten, so the project reloads its reference
            // data from the masters.
            if (haveRebrowsedSets)
            {
                SelectedNode.ProjectModel.ResetReferencesToProject();
            }

            // Ids changed, so duplicates are rechecked, shortcuts repathed and view models
            // rebuilt; the argument on the UpdateDataShortcutViewModels call is always false here
            // because this branch needs haveChanges to be true.
            if (haveChanges)
            {
                SelectedNode.ProjectModel.IsModified = true;
                SelectedNode.ProjectModel.Project.RecheckForDuplicates();
                SelectedNode.ProjectModel.Project.RepathDatashortcuts();
                SelectedNode.ProjectModel.UpdateDataShortcutViewModels(!haveChanges);

                this.ResetValidationResults(); //this will reset cached validations 
            }

            // The touched shortcuts are passed as a non-null parameter, so the missing-set pass
            // runs on them without showing its own message.
            if (resolvedDatashortcuts.Any())
            {
                ResolveMissingSetCmdExecute(resolvedDatashortcuts);
            }

            // resolvedCount counts only renumbered shortcuts, not the ones that kept their id.
            if (parameter == null)
                MessageWindow.Show(new MvModel
                    { Caption = Localisation.ProjectEditorViewModel_ResolveDuplicatedModelIdsCmdExecute_Resolve_Model_Id_duplication,
                        UpperText =
                            string.Format(Localisation
                                .ProjectEditorViewModel_ResolveDuplicatedModelIdsCmdExecute_Duplication_set_is_resolved_for__0__Data_Shortcuts,
                                resolvedCount),
                        Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Information
                    });
        }

        /// <summary>
        /// Enabled when at least one selected shortcut carries a validation error produced by a
        /// ModelRule.
        /// </summary>
        public bool ResolveDuplicatedModelIdsCmdCanExecute(object parameter)
        {
            if (SelectedDatashorts == null || SelectedDatashorts.Count == 0)
            {
                return false;
            }

            return SelectedDatashorts.Any(it => it.Errors != null && it.Errors.Any(er => er.Rule is ModelRule));
        }

        /// <summary>
        /// Takes any IEnumerable&lt;DatashortcutViewModel&gt;, which is how the List from the
        /// duplicate-id repair is accepted; a null parameter means the current selection plus a
        /// summary message.
        /// </summary>
        public void ResolveMissingSetCmdExecute(object parameter)
        {
            var dsToResolve = parameter == null ? SelectedDatashorts : parameter as IEnumerable<DatashortcutViewModel>;

            if (dsToResolve == null)
            {
                return;
            }

            var haveChanges = false;
            var resolvedCount = 0;
            foreach (var ds in dsToResolve)
            {
                // A missing set is recognised by comparing the error's localized message text, the
                // same test CanExecute uses.
                if (ds.Errors.Any(er => er.Message == Localisation.Data_Shortcut_refernece_not_set_to_Source_document))
                {
                    // The source document is looked up from the shortcut's stored relative DWG
                    // path; an empty result means no DMS document was found, so the shortcut is
                    // skipped and not counted.
                    var odmaId = Dms.Provider.OdmaIdFromPath(ds.DataShortcut.DWGRelPath);
                    if (!string.IsNullOrEmpty(odmaId))
                    {
                        ds.RebrowseToSource(odmaId);
                        haveChanges = true;
                        resolvedCount++;
                    }
                }
            }

            if (haveChanges)
            {
                SelectedNode.ProjectModel.IsModified = true;
                SelectedNode.ProjectModel.UpdateDataShortcutViewModels();

                this.ResetValidationResults(); //this will reset cached validations
            }

            if (parameter == null)
                MessageWindow.Show(new MvModel
                    { Caption = Localisation.ProjectEditorViewModel_ResolveMissingSetCmdExecute_Missing_set_repair,
                        UpperText =
                            string.Format(Localisation
                                .ProjectEditorViewModel_ResolveMissingSetCmdExecute_Missing_set_is_repaired_for__0__Data_Shortcut_s_,
                                resolvedCount),
                        Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Information
                    });
        }

        /// <summary>
        /// Mirrors the per-shortcut test in ResolveMissingSetCmdExecute, so the command is enabled
        /// only when at least one selected shortcut would be repaired.
        /// </summary>
        public bool ResolveMissingSetCmdCanExecute(object parameter)
        {
            if (SelectedDatashorts == null || SelectedDatashorts.Count == 0)
            {
                return false;
            }

            return SelectedDatashorts.Any(it =>
                it.Errors != null && it.Errors.Any(er =>
                    er.Message == Localisation.Data_Shortcut_refernece_not_set_to_Source_document));
        }

        /// <summary>
        /// Each RelayCommand takes the CanExecute predicate first and the Execute handler second;
        /// the command properties below stay null until this runs.
        /// </summary>
        private void InitShortcutCommands()
        {
            FindShortcutCmd = new RelayCommand(FindShortcutCmdCanExecute, FindShortcutCmdExecute);
            RebrowseShortcutCmd = new RelayCommand(RebrowseShortcutCmdCanExecute, RebrowseShortcutCmdExecute);
            DeleteShortcutCmd = new RelayCommand(DeleteShortcutCmdCanExecute, DeleteShortcutCmdExecute);
            CutShortcutCmd = new RelayCommand(CutShortcutCmdCanExecute, CutShortcutCmdExecute);
            CopyShortcutCmd = new RelayCommand(CopyShortcutCmdCanExecute, CopyShortcutCmdExecute);
            PasteShortcutCmd = new RelayCommand(PasteShortcutCmdCanExecute, PasteShortcutCmdExecute);
            SelectAllCmd = new RelayCommand(SelectAllCmdCanExecute, SelectAllCmdExecute);
            OpenSourceCmd = new RelayCommand(OpenSourceCmdCanExecute, OpenSourceCmdExecute);
            PropertiesSourceCmd = new RelayCommand(PropertiesSourceCmdCanExecute, PropertiesSourceCmdExecute);
            CopySourceCmd = new RelayCommand(CopySourceCmdCanExecute, CopySourceCmdExecute);
            ShowSrcInBrowserCmd = new RelayCommand(ShowSrcInBrowserCmdCanExecute, ShowSrcInBrowserCmdExecute);
            RenameDlgCmd = new RelayCommand(RenameDlgCmdCanExecute, RenameDlgCmdExecute);
            ShowParentAlignmentCmd = new RelayCommand(ShowParentAlignmentCmdCanExecute, ShowParentAlignmentCmdExecute);
            PreffixSuffixCmd = new RelayCommand(PreffixSuffixCmdCanExecute, PreffixSuffixCmdExecute);
            CleanClipboardCmd = new RelayCommand(CleanClipboardCmdCanExecute, CleanClipboardCmdExecute);
            OpenXmlCmd = new RelayCommand(OpenXmlCmdCanExecute, OpenXmlCmdExecute);
            SelectChildrenCmd = new RelayCommand(SelectChildrenCmdCanExecute, SelectChildrenCmdExecute);
            ShowShortcutUsagesCmd = new RelayCommand(ShowShortcutUsagesCmdCanExecute, ShowShortcutUsagesCmdExecute);
            ExploreShortcutsUsagesCmd =
                new RelayCommand(ExploreShortcutsUsagesCmdCanExecute, ExploreShortcutsUsagesCmdExecute);
            ValidateShortcutsCmd = new RelayCommand(ValidateShortcutsCmdCanExecute, ValidateShortcutsCmdExecute);
            SetParentShortcutCmd = new RelayCommand(SetParentShortcutCmdCanExecute, SetParentShortcutCmdExecute);
            SelectNoneCmd = new RelayCommand(SelectNoneCmdCanExecute, SelectNoneCmdExecute);
        }

        public RelayCommand FindShortcutCmd { get; set; }
        public RelayCommand RebrowseShortcutCmd { get; set; }
        public RelayCommand CutShortcutCmd { get; set; }
        public RelayCommand CopyShortcutCmd { get; set; }
        public RelayCommand PasteShortcutCmd { get; set; }
        public RelayCommand DeleteShortcutCmd { get; set; }
        public RelayCommand SelectAllCmd { get; set; }
        public RelayCommand SelectNoneCmd { get; set; }
        public RelayCommand OpenSourceCmd { get; set; }
        public RelayCommand PropertiesSourceCmd { get; set; }
        public RelayCommand CopySourceCmd { get; set; }
        public RelayCommand ShowSrcInBrowserCmd { get; set; }
        public RelayCommand RenameDlgCmd { get; set; }
        public RelayCommand ShowParentAlignmentCmd { get; set; }
        public RelayCommand PreffixSuffixCmd { get; set; }
        public RelayCommand CleanClipboardCmd { get; set; }
        public RelayCommand OpenXmlCmd { get; set; }
        public RelayCommand SelectChildrenCmd { get; set; }
        public RelayCommand ShowShortcutUsagesCmd { get; set; }
        public RelayCommand ExploreShortcutsUsagesCmd { get; set; }
        public RelayCommand ValidateShortcutsCmd { get; set; }
        public RelayCommand SetParentShortcutCmd { get; set; }

        /// <summary>
        /// Matches by case-sensitive substring on the view model file name, the shortcut file name
        /// or the shortcut name. Repeated runs step through the matches: with three matches and the
        /// third selected, index becomes 3 and wraps to 0. A selection outside the matches gives
        /// IndexOf -1, so the first match is chosen.
        /// </summary>
        public void FindShortcutCmdExecute(object parameter)
        {
            var list = DatashortcutList.Where(ds => ds.Filename.Contains(FindShortcutString) ||
                                                    ds.DataShortcut.Filename.Contains(FindShortcutString) ||
                                                    ds.DataShortcut.Name.Contains(FindShortcutString)).ToList();

            if (Datagrid.SelectedItem != null && list.Any())
            {
                var index = list.IndexOf((DatashortcutViewModel)Datagrid.SelectedItem) + 1;
                if (index >= list.Count)
                {
                    index = 0;
                }

                Datagrid.SelectedItem = list[index];
                Datagrid.ScrollIntoView(Datagrid.SelectedItem);
            }
            else
            {
                // With no selection, or no match, the first match or null is selected without
                // scrolling.
                Datagrid.SelectedItem = list.FirstOrDefault();
            }
        }

        public bool FindShortcutCmdCanExecute(object parameter)
        {
            return DatashortcutList != null && DatashortcutList.Any() &&
                   !string.IsNullOrEmpty(FindShortcutString);
        }

        /// <summary>
        /// Moves a shortcut to a new source document. Shortcuts sharing its source and its children
        /// (shortcuts using it as parent alignment) are gathered; silent mode acts as a Yes, moving
        /// all of them without asking.
        /// </summary>
        public void RebrowseToOdmaid(ProjectViewModel pvw, DatashortcutViewModel ds, string selectedOdmaid,
            bool silent = false)
        {
            var refetencingDatashortcuts = ds.DataShortcut.GetDatashortcutsWithSameSource();

            var childrenDatashortcuts = ds.DataShortcut.GetChildrenDatashortcut();
            refetencingDatashortcuts.AddRange(childrenDatashortcuts);

            // When not silent the default is No, so if no non-child shortcut shares the source no
            // question is asked and only the children follow.
            var messageResult = silent ? MessageBoxResult.Yes : MessageBoxResult.No;
            if (!silent)
            {
                // Except removes the children, so the question appears only when other, unrelated
                // shortcuts share the source.
                if (refetencingDatashortcuts.Except(childrenDatashortcuts).Any())
                {
                    messageResult = MessageWindow.Show(new MvModel
                        {
                            Caption = Localisation.Re_Browse,
                            UpperText = Localisation.The_Data_Shortcut_s__,
                            DatashortcutList = refetencingDatashortcuts.Distinct().ToList(),
                            LowerText = Localisation.RefersToSame_DoWant, Buttons = MessageBoxButton.YesNoCancel,
                            Image = MessageBoxImage.Question
                        });
                }

                if (messageResult == MessageBoxResult.Cancel)
                {
                    return;
                }
            }

            // The chosen shortcut is re-browsed in every outcome that does not return on Cancel.
            ds.RebrowseToSource(selectedOdmaid);
            if (messageResult == MessageBoxResult.Yes)
            {
                // Alignment shortcuts being moved are mapped to their own children before
                // SetSourceBy, so those parent links can be reapplied after the source change.
                var parentShortcutsWithChildren = refetencingDatashortcuts
                    .Where(ads => ads.Type == DataShortcutType.Alignments).Distinct()
                    .ToDictionary(shortcut => shortcut, shortcut => shortcut.GetChildrenDatashortcut());

                refetencingDatashortcuts.SetSourceBy(ds.ProjectViewModel.Document, ds.DataShortcut);
                foreach (var datashortcut in parentShortcutsWithChildren)
                {
                    datashortcut.Value.SetParentBy(datashortcut.Key);
                }
            }
            else
            {
                // On No only the children follow the new source, since they depend on this
                // shortcut as parent; the user is told which ones changed.
                childrenDatashortcuts.SetSourceBy(ds.ProjectViewModel.Document, ds.DataShortcut);

                if (!silent && childrenDatashortcuts.Any())
                {
                    MessageWindow.Show(new MvModel
                        {
                            Caption = Localisation.Re_Browse,
                            UpperText = Localisation
                                .This_data_shortcut_is_used_as_Parent_alignment_in_the_following_data_shortcut_s__,
                            DatashortcutList = childrenDatashortcuts.Distinct().ToList(),
                            LowerText = Localisation
                                .Source_drawing_in_data_shortcut_s__above_was_updated_for_consistency_,
                            Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Information
                        });
                }
            }

            // In both branches the children are pointed back at this shortcut as their parent.
            childrenDatashortcuts.SetParentBy(ds.DataShortcut);
            UpdateAffectedModels(messageResult == MessageBoxResult.Yes ? refetencingDatashortcuts : childrenDatashortcuts);
            pvw.ResetSourceDocumentMonikers();

            // Remembered so the next re-browse dialog opens in the same folder.
            DatasourceSessionSettings.LastUsedSourceDrawingFolder = Dms.Provider.DocumentInfo.GetParentFolder(selectedOdmaid);
            ds.UpdateModel(true);
            pvw.IsModified = true;
        }

        /// <summary>
        /// Refuses when the selected shortcut's model id occurs more than once in the project, then
        /// asks the user to accept a re-browse without drawing validation before offering a single,
        /// read-only, DMS-only document picker.
        /// </summary>
        public void RebrowseShortcutCmdExecute(object parameter)
        {
            if (SelectedNode.ProjectModel.Project.Items.Where(d => d.ModelId == SelectedDatashorts[0].ModelId).Count() > 1)
            {
                MessageWindow.Show(new MvModel
                    {
                        Caption = Localisation.Re_Browse,
                        UpperText = Localisation.SelectedDataShortcutHasDuplicatedModelId,
                        Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Error
                    });
                return;
            }
            if (MessageWindow.Show(new MvModel
                {
                    Caption = Localisation.Re_Browse, UpperText = Localisation.RebrowseWillBeWithoutValidation,
                    LowerText = Localisation.Are_you_sure_you_want_to_rebrowse_without_drawing_validation_,
                    Buttons = MessageBoxButton.YesNo, Image = MessageBoxImage.Warning
                }) != MessageBoxResult.Yes)
            {
                return;
            }

            var dialog = new SelectDocumentDialog(Dms.Provider)
            {
                ReadOnly = true,
                MultipleSelection = false,
                AllowLocal = false,
                AllowDSSwitch = false
            };

            if (!string.IsNullOrEmpty(DatasourceSessionSettings.LastUsedSourceDrawingFolder))
            {
                dialog.Folder = new Folder(DatasourceSessionSettings.LastUsedSourceDrawingFolder, Dms.Provider);
            }

            if (dialog.ShowDialog() == DmsDialogResult.OK)
            {
                // Only the first selected ODMA id is used, and the dialog allows a single
                // selection.
                RebrowseToOdmaid(SelectedNode.ProjectModel, SelectedDatashorts[0], dialog.SelectedOdmaids[0], false);
            }
        }

        /// <summary>
        /// Needs exactly one selected shortcut in a writable project and that shortcut must have no
        /// parent; children are moved along with their parent by RebrowseToOdmaid.
        /// </summary>
        public bool RebrowseShortcutCmdCanExecute(object parameter)
        {
            return SelectedDatashorts != null &&
                   SelectedDatashorts.Count == 1 &&
                   (SelectedNode != null && !SelectedNode.ProjectModel.IsReadOnly) &&
                   SelectedDatashorts[0].DataShortcut.GetParent() == null; //allow only for orphans
        }

        /// <summary>
        /// Returns false as soon as the user answers No to a prompt, true after removal. A warning
        /// about children comes first, then one about master documents whose set would break; the
        /// plain deletion prompt appears only when there are neither children nor affected masters.
        /// </summary>
        public bool DeleteDataShortcuts(ProjectViewModel pvm, IEnumerable<DatashortcutViewModel> dsvms)
        {
            // Materialised once so the shortcuts are not enumerated again for each query below.
            var list = dsvms as IList<DatashortcutViewModel> ?? dsvms.ToList();
            var childrenShortcuts = list.Select(it => it.DataShortcut).GetChildrenDatashortcut();
            if (childrenShortcuts.Any())
            {
                if (MessageWindow.Show(new MvModel
                    {
                        Caption = Localisation.Delete, UpperText = Localisation.The_Data_Shortcut_s__,
                        DatashortcutList = childrenShortcuts.Distinct().ToList(),
                        LowerText = Localisation.AreUsingThisDataShortcutAsParentAlign,
                        Buttons = MessageBoxButton.YesNo, Image = MessageBoxImage.Question
                    }) == MessageBoxResult.No)
                {
                    return false;
                }
            }

            // Masters that use any of the shortcuts, turned into monikers for display.
            var masterDocsMonikers = pvm.GetMasterDocuments(list.Select(d => d.DataShortcut)).Select(m => Dms.Provider.DocumentInfo.GetMoniker(m)).ToList();
            if (masterDocsMonikers.Any())
            {
                if (MessageWindow.Show(new MvModel
                    {
                        Caption = Localisation.Delete, UpperText = Localisation.The_set_for_master_document_s__,
                        MonikerList = masterDocsMonikers,
                        LowerText = Localisation.WillBeCorruptedIfdelete, Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Warning
                    }) == MessageBoxResult.No)
                {
                    return false;
                }
            }
            else if (!childrenShortcuts.Any())
            {
                if (MessageWindow.Show(new MvModel
                    {
                        Caption = Localisation.Delete, UpperText = Localisation.The_Data_Shortcut_s__,
                        DatashortcutList = list.Select(ds => ds.DataShortcut).ToList(),
                        LowerText = Localisation.WillBeDeletedContinue, Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Warning
                    }) == MessageBoxResult.No)
                {
                    return false;
                }
            }

            // Each shortcut is removed from the project data, from the view-model collection and
            // from the document's set.
            foreach (var shortcut in list)
            {
                pvm.Project.Remove(shortcut.DataShortcut);
                pvm.Remove(shortcut);
                pvm.Document.RemoveDatashortcutFromSet(shortcut.DataShortcut);
            }

            // Children lost their parent alignment, so their models are updated.
            if (childrenShortcuts.Any())
            {
                UpdateAffectedModels(childrenShortcuts);
            }

            pvm.IsModified = true;
            // Refreshes the grid, the save commands' enabled state, the source monikers and the
            // node's item count.
            UpdateDatashortcutList(true, false);
            SaveProjectCmd.RaiseCanExecuteChanged();
            SaveAllProjectsCmd.RaiseCanExecuteChanged();
            pvm.ResetSourceDocumentMonikers();
            SelectedNode.ResetItemsCount();

            return true;
        }

        /// <summary>
        /// The result of DeleteDataShortcuts is not needed here; a cancel simply leaves the
        /// selection unchanged.
        /// </summary>
        public void DeleteShortcutCmdExecute(object parameter)
        {
            DeleteDataShortcuts(SelectedNode.ProjectModel, SelectedDatashorts);
        }

        /// <summary>
        /// Available only in the project view, with a non-empty selection and a project that is not
        /// read-only.
        /// </summary>
        public bool DeleteShortcutCmdCanExecute(object parameter)
        {
            return ProjectView && SelectedDatashorts != null && SelectedDatashorts.Any() &&
                   (SelectedNode != null && !SelectedNode.ProjectModel.IsReadOnly);
        }

        #endregion
    }
}
