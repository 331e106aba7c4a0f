/*
 * Implements cut, copy and paste of data shortcuts between opened projects, plus grid selection
 * commands and commands on a shortcut's source document. Cut and copy fill the shared
 * ExchangeDatashorts list from SelectedDatashorts and, after asking the user, extend it with
 * related parents or children. They also record in DeleteExchangeDatashorts whether a later paste
 * must remove the originals. Paste reads that list and flag, checks the source project, its XML
 * files and the target datasource, and for a cut across projects checks out the master documents
 * so their references can be repointed. Each shortcut is then moved, added or overwritten in the
 * selected node's project, and the flag is cleared at the end.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using DmsApi;
using DmsApi.Interfaces;
using DmsApi.Storage;
using System.Windows.Controls;
using System.Windows.Threading;

namespace Bentley.DSProjectEditor
{
    public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
    {
        #region Commands executions

        /// <summary>
        /// The exchange list is rebuilt from the selection, so a previous cut or copy is discarded
        /// even when this cut is refused.
        /// </summary>
        public void CutShortcutCmdExecute(object parameter)
        {
            ExchangeDatashorts.Clear();
            foreach (var i in SelectedDatashorts)
            {
                ExchangeDatashorts.Add(i);
            }

            // GetParent yields the parents of the selected shortcuts, and Except drops those
            // already in the set. For a selection {B} whose parent A is not selected, notIncluded
            // is {A} and the cut is refused.
            var notIncluded = SelectedDatashorts.Select(d => d.DataShortcut).GetParent().Distinct().Except(ExchangeDatashorts.Select(d => d.DataShortcut));
            if (notIncluded.Any())
            {
                MessageWindow.Show(
                    new MvModel
                    {
                        Caption = Localisation.Cut,
                        UpperText = Localisation.The_Data_Shortcut_s__are_depend_on_,
                        DatashortcutList = notIncluded.ToList(),
                        LowerText = Localisation.Please_perform_cut_operation_for_these_shortcut_s__first,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                // A refused cut leaves the clipboard empty, and the notifications refresh
                // bindings, so PasteShortcutCmdCanExecute turns false.
                ExchangeDatashorts.Clear();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
                CleanClipboardCmd.RaiseCanExecuteChanged();
                return;
            }

            // Children of the selection that are outside the set are only offered. Answering No
            // keeps the cut with just the selected shortcuts.
            var notCompleted = SelectedDatashorts.Select(d => d.DataShortcut).GetChildrenDatashortcut().Distinct().Except(ExchangeDatashorts.Select(d => d.DataShortcut));
            if (notCompleted.Any())
            {
                var result = MessageWindow.Show(
                    new MvModel
                    {
                        Caption = Localisation.Cut,
                        UpperText = Localisation.The_Data_Shortcut_s__have_the_following_children_,
                        DatashortcutList = notCompleted.ToList(),
                        LowerText = Localisation.Do_you_want_to_include_the_dependencies_in_copy_set_,
                        Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Question
                    }) == MessageBoxResult.Yes;

                if (result)
                {
                    // The missing children are added to the exchange list as view models, the same
                    // type as the selected entries.
                    foreach (var ds in GetViewModels(notCompleted))
                    {
                        ExchangeDatashorts.Add(ds);
                    }
                }
            }

            // Marks the set as cut: the paste removes each pasted shortcut from its source project
            // and, across projects, repoints master document references.
            DeleteExchangeDatashorts = true;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
            CleanClipboardCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Cut is limited to exactly one selected shortcut in the project view, and to a selected
        /// node whose project is not read-only.
        /// </summary>
        public bool CutShortcutCmdCanExecute(object parameter)
        {
            return ProjectView && SelectedDatashorts != null && SelectedDatashorts.Count == 1 && SelectedNode != null && !SelectedNode.ProjectModel.IsReadOnly;
        }

        /// <summary>
        /// Unlike cut, missing parents do not block a copy; they are only offered for inclusion.
        /// </summary>
        public void CopyShortcutCmdExecute(object parameter)
        {
            ExchangeDatashorts.Clear();
            foreach (DatashortcutViewModel i in SelectedDatashorts)
            {
                ExchangeDatashorts.Add(i);
            }

            var selectedShortcuts = SelectedDatashorts.Select(d => d.DataShortcut).GetParent().Distinct();
            var notIncluded = selectedShortcuts.Except(ExchangeDatashorts.Select(d => d.DataShortcut));
            if (notIncluded.Any())
            {
                // The dialog lists every parent of the selection, including parents already in the
                // set, while only the missing ones are added on Yes.
                var result = MessageWindow.Show(
                    new MvModel
                    {
                        Caption = Localisation.Copy,
                        UpperText = Localisation.The_Data_Shortcut_s__are_depend_on_,
                        DatashortcutList = selectedShortcuts.ToList(),
                        LowerText = Localisation.Do_you_want_to_include_the_dependencies_in_copy_set_,
                        Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Question
                    }) == MessageBoxResult.Yes;

                if (result)
                {
                    foreach (var ds in GetViewModels(notIncluded))
                    {
                        ExchangeDatashorts.Add(ds);
                    }
                }
            }

            // A copy keeps the originals in the source project.
            DeleteExchangeDatashorts = false;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
            CleanClipboardCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Copy accepts any number of selected shortcuts, but at least one.
        /// </summary>
        public bool CopyShortcutCmdCanExecute(object parameter)
        {
            return ProjectView && SelectedDatashorts != null && SelectedDatashorts.Any();
        }

        /// <summary>
        /// The checks run in this order: source project open, XML files present, same datasource,
        /// same-project warning, cut dependencies, and master document checkout. Each check can end
        /// the paste before any shortcut is added.
        /// </summary>
        public void PasteShortcutCmdExecute(object parameter)
        {
            // The project of the first exchanged entry is used as the source for the whole set.
            var sourceProjectModel = ExchangeDatashorts[0].ProjectViewModel;

            // If the source project is no longer opened, its entries cannot be pasted, so the
            // clipboard is emptied.
            if (!OpenedProjects.Any(op => op.ProjectModel == sourceProjectModel))
            {
                MessageWindow.Show(
                    new MvModel
                    {
                        Caption = Localisation.Paste,
                        UpperText = Localisation.The_Source_Project_should_be_opened_to_perform_paste,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                ExchangeDatashorts.Clear();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExchangeDatashorts));
                return;
            }

            // The query is deferred. It is evaluated again by each Any and Select that uses it,
            // and is also rebuilt after a reload.
            var filesMissed = ExchangeDatashorts.Select(dsvm => dsvm.DataShortcut).Where(xds => !File.Exists(xds.XmlFilename));
            if (filesMissed.Any())
            {
                // Only for a read-only source, the document of the first missing shortcut's
                // project is refreshed without references. On success the project is reloaded and
                // the missing files are computed again.
                if (sourceProjectModel.IsReadOnly)
                {
                    var ds = filesMissed.First();
                    string destination;
                    if (Dms.Provider.Document.UpdateLocalCopy(ds.Project.ODMAID, UpdateDocumentFlags.DoNotFetchReferences, out destination))
                    {
                        ds.Project.ReloadProject(true);
                        filesMissed = ExchangeDatashorts.Select(dsvm => dsvm.DataShortcut).Where(xds => !File.Exists(xds.XmlFilename));
                    }
                }
                // Missing files end the paste but keep the clipboard. Each missing XML file name
                // is listed once.
                if (filesMissed.Any())
                {
                    MessageWindow.Show(new MvModel
                    {
                        UpperText = Localisation.Failed_to_paste_the_Data_Shortcut_s__The_following_files_are_missing_,
                        Caption = Localisation.Paste,
                        ItemsList = filesMissed.Select(ds => ds.XmlFilename).Distinct().ToList(),
                        LowerText = Localisation.It_s_possible_that_copied_data_is_out_of_date_and_Copy_operation_should_be_redone,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                    return;
                }
            }

            // Only the first entry's SourceOdmaid is compared with the target project's
            // datasource.
            if (ExchangeDatashorts.First().SourceOdmaid.IsInDatasource(SelectedNode.ProjectModel.ProjectDatasource) == false)
            {
                MessageWindow.Show(
                    new MvModel
                    {
                        UpperText = Localisation.Paste_is_allowed_only_into_the_projects_which_are_placed_in_the_same_datasource_as_the_source_project_,
                        Caption = Localisation.Paste,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Hand
                    });
                return;
            }

            // The same source and target project turns the paste into a move within that project,
            // handled first in the loop below.
            var sameProjectDragDrop = (sourceProjectModel == SelectedNode.ProjectModel);
            if (sameProjectDragDrop && !DeleteExchangeDatashorts && ShowCopyAsCutWarning)
            {
                MvModel wz = new MvModel
                {
                    Caption = Localisation.Paste,
                    UpperText = Localisation.You_cannot_copy_a_data_shortcut_within_the_same_project,
                    CheckboxCaption = Localisation.Do_not_show_this_message_during_current_session,
                    CheckboxValue = false,
                    Buttons = MessageBoxButton.YesNo,
                    Image = MessageBoxImage.Exclamation
                };

                MessageBoxResult mbr = MessageWindow.Show(wz);
                // Ticking the checkbox turns this warning off for the rest of the session,
                // whatever button is pressed.
                if (wz.CheckboxValue)
                {
                    ShowCopyAsCutWarning = false;
                }

                // No ends the paste, and Yes continues with the copy.
                if (mbr == MessageBoxResult.No)
                    return;
            }

            //when pasting cut data shortcuts into another project, ask about the shortcuts that depend on them
            if (!sameProjectDragDrop && DeleteExchangeDatashorts)
            {
                // The selected node is captured before the dialog and restored afterwards if it
                // changed while the dialog was open.
                var selectedNode = SelectedNode;
                // Shortcuts whose parents are being moved away but which are not in the set
                // themselves. The user must confirm the move anyway, or the paste stops.
                var notIncluded = ExchangeDatashorts.Select(ds => ds.DataShortcut).GetChildrenDatashortcut().Except(ExchangeDatashorts.Select(ds => ds.DataShortcut));
                if (notIncluded.Any())
                {
                    var result = MessageWindow.Show(
                       new MvModel
                       {
                           Caption = Localisation.Move,
                           UpperText = Localisation.The_Data_Shortcut_s__,
                           DatashortcutList = notIncluded.ToList(),
                           LowerText = Localisation.AreUsingThisDataShortcutAsParentAlign,
                           Buttons = MessageBoxButton.YesNo,
                           Image = MessageBoxImage.Question
                       }) == MessageBoxResult.Yes;

                    if (!result)
                    {
                        return;
                    }
                }

                if (selectedNode != SelectedNode)
                {
                    SelectedNode = selectedNode;
                }
            }

            //DmsDocument(s) will be stored there
            var openedReferences = new Dictionary<string, DmsDocument>();
            //message would be shown once
            if (DeleteExchangeDatashorts && !sameProjectDragDrop)
            {
                // Master documents that reference the cut shortcuts are collected once. Each one
                // is opened read-write and locked, then stored in openedReferences by its ODMA id
                // for the reference update in the loop.
                var masterDocuments = sourceProjectModel.GetMasterDocuments(ExchangeDatashorts.Select(dsm => dsm.DataShortcut));

                if (masterDocuments.Any())
                {
                    var result = MessageWindow.Show(
                        new MvModel
                        {
                            Caption = Localisation.Paste,
                            UpperText = Localisation.The_set_for_master_document_s__,
                            MonikerList = masterDocuments.ToList(),
                            LowerText = Localisation.ShouldBeRebuildToKeepConsistency,
                            Buttons = MessageBoxButton.YesNo,
                            Image = MessageBoxImage.Exclamation
                        });
                    if (result == MessageBoxResult.No)
                    {
                        return;
                    }
                    foreach (var masterDocument in masterDocuments)
                    {
                        // The key check skips a master document already opened in this loop.
                        if (!openedReferences.ContainsKey(masterDocument))
                        {
                            string error = "";
                            bool alreadyOpen = false;
                            // When the DMS reports the document as already open, the lock step is
                            // skipped and ok alone decides success.
                            var ok = Dms.Provider.Document.Open(masterDocument, OpenDocumentMode.ReadWrite | OpenDocumentMode.ThrowIfDocumentAlreadyOpen, out error, out alreadyOpen);
                            if (ok && alreadyOpen == false)
                            {
                                ok = Dms.Provider.Document.Lock(masterDocument);
                                if (ok == false)
                                {
                                    // A document opened here that cannot be locked is closed again
                                    // before the failure path.
                                    Dms.Provider.Document.Close(masterDocument, CloseDocumentMode.Default);
                                }
                            }

                            // On success a fresh DmsDocument is read for the master, so its
                            // References reflect the checked-out copy.
                            if (ok)
                            {
                                //reload the document
                                openedReferences.Add(masterDocument, DmsDocument.FromOdmaid(Dms.Provider, masterDocument));
                            }
                            else
                            {
                                MessageWindow.Show(
                                    new MvModel
                                    {
                                        Caption = Localisation.Paste,
                                        UpperText = Localisation.Cannot_check_out_the_master_document_,
                                        MonikerList = new List<string> { Dms.Provider.DocumentInfo.GetMoniker(masterDocument) },
                                        LowerText = Localisation.The_operation_cannot_be_completed_,
                                        Buttons = MessageBoxButton.OK,
                                        Image = MessageBoxImage.Hand
                                    });
                                // On a failure, every master document already checked out is
                                // unlocked and closed. The paste then stops before any shortcut
                                // has been changed.
                                foreach (var dmsDocument in openedReferences.Values)
                                {
                                    dmsDocument.Unlock(true);
                                    dmsDocument.Close();
                                }
                                return;
                            }
                        }
                    }
                }
            }

            // overwriteConflicts says whether to keep asking about conflicts, and performOverwrite
            // holds the answer to reuse. For example, answering No with the checkbox ticked sets
            // them to false and false, so later conflicts are skipped silently.
            var overwriteConflicts = true;
            var performOverwrite = false;
            var unpasted = new List<CivilDataShortcut.DataShortcut>();
            // selFolder is null when the selected node is not a folder, which sends new shortcuts
            // to the project root and disables the in-project move.
            var selFolder = SelectedNode as FolderNodeView;
            foreach (var dsvm in ExchangeDatashorts.Select(d => d))
            {
                // Within one project, a shortcut already in it is moved to the selected folder
                // instead of being duplicated. A failed move is reported in unpasted.
                if (sameProjectDragDrop && SelectedNode.ProjectModel.Project.Contains(dsvm.DataShortcut) && selFolder != null)
                {
                    if (SelectedNode.ProjectModel.Project.Move(dsvm.DataShortcut, selFolder.Folder) == false)
                    {
                        unpasted.Add(dsvm.DataShortcut);
                    }
                    else
                    {
                        sourceProjectModel.IsModified = true;
                    }
                    continue;
                }

                // The lazy query is read only in the cut branch below. It selects the source
                // project's references whose ModelId equals that of the shortcut being pasted.
                var refToProject = sourceProjectModel.ReferencesToProject.Where(r => r.ModelId == dsvm.DataShortcut.ModelId);

                // A conflict is a target shortcut with the same Guid as the pasted one.
                var childDatashortcut = SelectedNode.ProjectModel.DataShortcutViewModels.FirstOrDefault(vm => vm.DataShortcut.Guid == dsvm.DataShortcut.Guid);
                if (childDatashortcut != null)
                {
                    //no need to ask more a single time
                    var dialogResult = performOverwrite ? MessageBoxResult.Yes : MessageBoxResult.No;
                    // Once the checkbox was ticked, the remembered answer in dialogResult is used
                    // without showing the dialog.
                    if (overwriteConflicts)
                    {
                        var overwrite = new MvModel
                        {
                            Caption = Localisation.Paste,
                            UpperText = Localisation.Project_already_contains_data_shortcut_copy_,
                            DatashortcutList = new List<CivilDataShortcut.DataShortcut> { childDatashortcut.DataShortcut },
                            LowerText = Localisation.Do_you_want_to_overwrite_existing_data_shortcut_,
                            CheckboxCaption = Localisation.Do_this_for_other_conflicts,
                            CheckboxValue = false,
                            Buttons = MessageBoxButton.YesNo,
                            Image = MessageBoxImage.Exclamation
                        };
                        dialogResult = MessageWindow.Show(overwrite);
                        if (overwrite.CheckboxValue)
                        {
                            overwriteConflicts = false;
                            performOverwrite = dialogResult == MessageBoxResult.Yes;
                        }
                    }

                    if (MessageBoxResult.No == dialogResult)
                    {
                        continue;
                    }

                    // The existing shortcut is removed from both the view model list and the
                    // project before its replacement is added.
                    SelectedNode.ProjectModel.Remove(childDatashortcut);
                    SelectedNode.ProjectModel.Project.Remove(childDatashortcut.DataShortcut);
                }

                CivilDataShortcut.DataShortcut newDs;
                // A shortcut goes into the selected folder only when the project has folders and a
                // folder node is selected; otherwise Add places it at the project root.
                if (SelectedNode.ProjectModel.Project.Folder.Any()
                    && selFolder != null)
                {
                    newDs = SelectedNode.ProjectModel.Project.Add(dsvm.DataShortcut, selFolder.Folder);
                }
                else
                {
                    newDs = SelectedNode.ProjectModel.Project.Add(dsvm.DataShortcut);
                }

                // A null result means Add failed. The shortcut is collected for the closing
                // report, and the source is left untouched.
                if (newDs == null)
                {
                    unpasted.Add(dsvm.DataShortcut);
                    continue;
                }

                //new shortcut created successful

                SelectedNode.ProjectModel.Add(newDs);
                // For a cut, the original is removed from the source project, from its view models
                // and from its document's set, and the source is marked modified.
                if (DeleteExchangeDatashorts)
                {
                    sourceProjectModel.Project.Remove(dsvm.DataShortcut);
                    sourceProjectModel.Remove(dsvm);
                    sourceProjectModel.Document.RemoveDatashortcutFromSet(dsvm.DataShortcut);
                    sourceProjectModel.IsModified = true;
                }
                // The new shortcut is registered in the target project document's set, and the
                // target is marked modified so saving becomes available.
                SelectedNode.ProjectModel.Document.AddDatashortcutToSet(newDs);
                SelectedNode.ProjectModel.IsModified = true;

                //not a folder move
                if (DeleteExchangeDatashorts)
                {
                    //update link for each existing master document
                    foreach (var r in refToProject)
                    {
                        // Each reference is taken out of its master, pointed at the target
                        // document and the new model id (with ElementID carrying the same number),
                        // then added back and saved locally. The indexer relies on the master
                        // having been opened above.
                        var document = openedReferences[r.MasterOdmaid];
                        //rebuild the collection
                        document.References.Remove(r);
                        //ElementId + ModelId + DocumentId
                        r.Odmaid = SelectedNode.ProjectModel.Document.OdmaId;
                        r.ModelId = newDs.ModelId;
                        r.ElementID = (ulong)newDs.ModelId;
                        document.References.Add(r);
                        document.SaveLocally();
                    }
                }
            }

            //we close all the referenced documents
            if (openedReferences.Any())
            {
                // After repointing, both projects' cached references are reset. Every master is
                // then unlocked and closed with its pending changes committed.
                sourceProjectModel.ResetReferencesToProject();
                SelectedNode.ProjectModel.ResetReferencesToProject();
                foreach (var dmsDocument in openedReferences.Values)
                {
                    dmsDocument.Unlock(true);
                    dmsDocument.Close(CloseDocumentMode.CommitPendingChanges);
                }
            }

            // Cached monikers and validation results of both projects are reset, and the grid is
            // rebuilt to show the result.
            sourceProjectModel.ResetSourceDocumentMonikers();
            SelectedNode.ProjectModel.ResetSourceDocumentMonikers();
            ResetValidationResults();
            UpdateDatashortcutList(true, false);

            // The exchange list is kept but the flag is cleared, so pasting the same set again
            // acts as a copy.
            DeleteExchangeDatashorts = false;

            SaveProjectCmd.RaiseCanExecuteChanged();
            SaveAllProjectsCmd.RaiseCanExecuteChanged();
            if (unpasted.Any())
            {
                MessageWindow.Show(
                    new MvModel
                    {
                        Caption = Localisation.Paste,
                        UpperText = Localisation.Failed_to_paste_the_Data_Shortcut_s__,
                        DatashortcutList = unpasted,
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Exclamation
                    }
                    );
            }
            SelectedNode.ResetItemsCount();
        }

        /// <summary>
        /// Paste also requires every exchanged shortcut to be compatible with the selected node.
        /// </summary>
        public bool PasteShortcutCmdCanExecute(object parameter)
        {
            return ProjectView && ExchangeDatashorts != null && ExchangeDatashorts.Any() && SelectedNode != null && !SelectedNode.ProjectModel.IsReadOnly
                && ExchangeDatashorts.All(ds => SelectedNode.IsCompatible(ds.DataShortcut));
        }

        public void SelectAllCmdExecute(object parameter)
        {
            this.Datagrid.SelectAll();
        }

        public bool SelectAllCmdCanExecute(object parameter)
        {
            // Select all needs at least one row in the current list.
            return ProjectView && DatashortcutList != null && DatashortcutList.Any();
        }

        public void SelectNoneCmdExecute(object parameter)
        {
            this.Datagrid.UnselectAll();
        }

        public bool SelectNoneCmdCanExecute(object parameter)
        {
            // Select none also needs at least one row already selected.
            return ProjectView && DatashortcutList != null && DatashortcutList.Any() && SelectedDatashorts != null && SelectedDatashorts.Count > 0;
        }

        public void OpenSourceCmdExecute(object parameter)
        {
            // Opens the source drawing of the single selected shortcut in its application.
            Dms.Provider.Document.OpenInApplication(SelectedDatashorts[0].DataShortcut.ReferenceODMAID, true);
        }

        public bool OpenSourceCmdCanExecute(object parameter)
        {
            // Enabled only for one selected shortcut that has a source ODMA id, and only while the
            // selected node's project is read-only.
            return SelectedDatashorts != null && SelectedDatashorts.Count == 1 && !string.IsNullOrEmpty(SelectedDatashorts[0].DataShortcut.ReferenceODMAID) && SelectedNode.ProjectModel.IsReadOnly;
        }

        public void PropertiesSourceCmdExecute(object parameter)
        {
            // After the DMS properties dialog closes, the project's cached moniker for the source
            // is invalidated. Every shortcut view model of that project is then updated, so
            // displayed names follow any change made in the dialog.
            var sourceOdmaid = SelectedDatashorts[0].DataShortcut.ReferenceODMAID;
            Dms.Provider.UI.DocumentProperties(sourceOdmaid);
            var project = SelectedDatashorts[0].ProjectViewModel;
            project.InvalidateMoniker(sourceOdmaid);
            foreach (var dsvm in project.DataShortcutViewModels)
            {
                dsvm.UpdateModel(false);
            }
        }

        public bool PropertiesSourceCmdCanExecute(object parameter)
        {
            // Unlike OpenSource, properties are available regardless of whether the project is
            // read-only.
            return SelectedDatashorts != null && SelectedDatashorts.Count == 1 && !string.IsNullOrEmpty(SelectedDatashorts[0].DataShortcut.ReferenceODMAID);
        }


        #endregion

        #region Auxillary methods

        /// <summary>
        /// Make a copy of file pointed by datashortcut into folder identified by destinationFodlerOdmaid
        /// </summary>
        /// <param name="projectModel">project which shortcut and its target to copy</param>
        /// <param name="ds">datashortcut to copy</param>
        /// <param name="destinationFoldeOdmaid">Place to copy to</param>
        /// <param name="alreadyCopied">odmaids key represents an srouce datashortcut odmaid and value - an odmaid of a new created document</param>
        /// <returns></returns>
        private bool CopySourceFileToFolder(ProjectViewModel projectModel, CivilDataShortcut.DataShortcut ds, string destinationFoldeOdmaid, IDictionary<string, string> alreadyCopied)
        {
            // An unresolved source path returns false before anything is copied or recorded.
            var sourcePath = ((IPathOperations)Dms.Provider).PathFromOdmaId(ds.ReferenceODMAID);
            if (string.IsNullOrEmpty(sourcePath))
            {
                return false;
            }

            //we create each unique target document once
            var destinationOdmaid = alreadyCopied.ContainsKey(ds.ReferenceODMAID) ? alreadyCopied[ds.ReferenceODMAID] : Dms.Provider.Document.SaveAs(ds.ReferenceODMAID, destinationFoldeOdmaid, Path.GetFileName(sourcePath));
            // An empty id means SaveAs produced no document. Nothing is recorded, so a later call
            // for the same source tries again.
            if (string.IsNullOrEmpty(destinationOdmaid))
            {
                return false;
            }

            if (!alreadyCopied.ContainsKey(ds.ReferenceODMAID))
            {
                alreadyCopied.Add(ds.ReferenceODMAID, destinationOdmaid);
            }

            // The shortcut is relinked to the copy through the project's document. A failed relink
            // returns false while the copy stays recorded in alreadyCopied.
            if (projectModel.Document.RelinkDatashortToSource(ds, destinationOdmaid, true) == false)
            {
                return false;
            }

            return true;
        }


        #endregion
    }
}
