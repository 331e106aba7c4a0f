/*
 * Runs find and replace over the names and source file names of the data shortcuts selected in a
 * ProjectEditorViewModel. Match tests one shortcut by prefix, suffix or anywhere, and AllMatched
 * re-evaluates it over the current selection on every access. FindNextCmd cycles _foundIndex
 * through those matches and marks the current one with IsFound. Replace applies DoReplace to that
 * shortcut, while Replace All applies it to every match. DoReplace can also rename the source
 * document through Dms, after a single question per command, and then updates the shortcuts that
 * share the source or are children of the renamed one.
 */
namespace Bentley.DSProjectEditor;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using CivilDataShortcut;

public class RenameDialogViewModel : PropertyObservable, IDisposable
{
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Clears IsFound so the last found shortcut does not stay marked after the dialog closes.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (disposing)
        {
            if (this.FoundShortcut != null)
            {
                this.FoundShortcut.IsFound = false;
            }
        }
    }

    private ProjectEditorViewModel _projectEditorViewModel;
    public ProjectEditorViewModel ProjectEditorViewModel
    {
        get { return this._projectEditorViewModel; }
        set
        {
            this._projectEditorViewModel = value;
            // File renaming is allowed only if every selected shortcut, plus those sharing its
            // source, has UsageCount 0. These two properties raise no change notification, so they
            // are set here, before RenameDialog assigns the DataContext.
            var dsList = DatashortcutExtenstions.GetDatashortcutsWithSameSource(
                this.ProjectEditorViewModel.SelectedDatashorts.Select(dsvm => dsvm.DataShortcut));
            this.InFileNamesEnabled = this.ProjectEditorViewModel.GetViewModels(dsList).All(dsvm => dsvm.UsageCount == 0);
            this.InFileNamesTooltipText = this.InFileNamesEnabled ?
                Localisation.ProcessSourceFileNames : Localisation.RenamingOfSourceFilesIsDenied;
        }
    }

    public RenameDialogViewModel()
    {
        this.FindNextCmd = new RelayCommand(this.FindNextCmdCanExecute, this.FindNextCmdExecute);
        this.ReplaceCmd = new RelayCommand(this.ReplaceCmdCanExecute, this.ReplaceCmdExecute);
        this.ReplaceAllCmd = new RelayCommand(this.ReplaceAllCmdCanExecute, this.ReplaceAllCmdExecute);
    }

    public RelayCommand ReplaceCmd { get; set; }

    public RelayCommand ReplaceAllCmd { get; set; }

    public RelayCommand FindNextCmd { get; set; }

    public string TextToFind
    {
        get { return this._textToFind; }
        set
        {
            // Every input setter refreshes all three commands and raises PropertyChanged, even
            // when the value is unchanged.
            this._textToFind = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.TextToFind));
        }
    }

    public string TextToReplaceWith
    {
        get { return this._textToReplaceWith; }
        set
        {
            this._textToReplaceWith = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.TextToReplaceWith));
        }
    }

    public bool InNames
    {
        get { return this._inNames; }
        set
        {
            this._inNames = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.InNames));
        }
    }

    public bool InFileNames
    {
        get { return this._inFileNames; }
        set
        {
            this._inFileNames = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.InFileNames));
        }
    }

    public bool InFileNamesEnabled { get; set; }

    public string InFileNamesTooltipText { get; set; }

    public bool OnlyPreffix
    {
        get { return this._onlyPreffix; }
        set
        {
            // The prefix and suffix modes exclude each other: turning one on clears the other
            // through that property's setter.
            if (this.OnlySuffix & value)
            {
                this.OnlySuffix = false;
            }

            this._onlyPreffix = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.OnlyPreffix));
        }
    }

    public bool OnlySuffix
    {
        get { return this._onlySuffix; }
        set
        {
            if (this.OnlyPreffix && value)
            {
                this.OnlyPreffix = false;
            }

            this._onlySuffix = value;
            this.UpdateCommandsState();
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.OnlySuffix));
        }
    }

    private void UpdateCommandsState()
    {
        this.ReplaceCmd.RaiseCanExecuteChanged();
        this.ReplaceAllCmd.RaiseCanExecuteChanged();
        this.FindNextCmd.RaiseCanExecuteChanged();
    }

    private bool _inNames;
    private bool _inFileNames;
    private bool _onlyPreffix;
    private bool _onlySuffix;
    /// <summary>
    /// -1 means no find has run yet; otherwise it is a position in the last AllMatched list. It is
    /// not reset when the search text changes, so the next find continues from the stored position
    /// in the newly computed list.
    /// </summary>
    private int _foundIndex = -1;

    public DatashortcutViewModel FoundShortcut { get; set; }
    private string _textToFind;
    /// <summary>
    /// Starts empty, so a replace with no replacement text deletes the matched text.
    /// </summary>
    private string _textToReplaceWith = string.Empty;

    /// <summary>
    /// Only the file name part of Filename is compared. With "Old" in prefix mode and InNames,
    /// "OldRoad" matches and "RoadOld" does not; with neither mode, both match. If InNames and
    /// InFileNames are both false, nothing matches.
    /// </summary>
    private bool Match(DatashortcutViewModel ds)
    {
        var fileName = Path.GetFileName(ds.DataShortcut.Filename);

        if (this.OnlyPreffix || this.OnlySuffix)
        {
            if (this.OnlyPreffix)
            {
                if(this.InNames && ds.DataShortcut.Name.StartsWith(this.TextToFind) ||
                    this.InFileNames && fileName != null && fileName.StartsWith(this.TextToFind))
                {
                    return true;
                }
            }
            if (this.OnlySuffix)
            {
                if (this.InNames && ds.DataShortcut.Name.EndsWith(this.TextToFind) ||
                    this.InFileNames && fileName != null && fileName.EndsWith(this.TextToFind))
                {
                    return true;
                }
            }
            return false;
        }
        else
        {
            return (this.InNames && ds.DataShortcut.Name.Contains(this.TextToFind) ||
                this.InFileNames && fileName != null && fileName.Contains(this.TextToFind));
        }
    }

    private List<DatashortcutViewModel> AllMatched => this.ProjectEditorViewModel.SelectedDatashorts
        .Where(ds => this.Match(ds)).Distinct().ToList();

    public void FindNextCmdExecute(object parameter)
    {
        if (this.FoundShortcut != null)
        {
            // The previous mark is cleared before the matches are recomputed, so at most one
            // shortcut carries IsFound.
            this.FoundShortcut.IsFound = false;
        }

        var foundShortcuts = this.AllMatched;
        if (!foundShortcuts.Any())
        {
            this.FoundShortcut = null;
            return;
        }

        // The first find takes index 0 and later finds advance and wrap: with 3 matches, index 2
        // becomes 3 and then wraps to 0.
        if (this._foundIndex == -1)
        {
            this._foundIndex = 0;
        }
        else
        {
            this._foundIndex++;
            if (this._foundIndex >= foundShortcuts.Count)
            {
                this._foundIndex = 0;
            }
        }
        this.FoundShortcut = foundShortcuts[this._foundIndex];
        this.FoundShortcut.IsFound = true;
        this.ProjectEditorViewModel.Datagrid.ScrollIntoView(this.FoundShortcut);
        // Refreshed so Replace becomes enabled now that FoundShortcut is set.
        UpdateCommandsState();
    }

    public bool FindNextCmdCanExecute(object parameter)
    {
        bool enabled = !string.IsNullOrEmpty(this.TextToFind) && (this.InNames || this.InFileNames) &&
               this.ProjectEditorViewModel.SelectedDatashorts.Any();

        // Evaluating can-execute has a side effect: once a search is no longer possible, the found
        // shortcut is unmarked and cleared. Refreshing the commands here cannot loop, because on
        // the next pass FoundShortcut is already null.
        if (!enabled && this.FoundShortcut != null)
        {
            this.FoundShortcut.IsFound = false;
            this.FoundShortcut = null;
            this.UpdateCommandsState();
        }
        return enabled;
    }

    /// <summary>
    /// Replaces the first ordinal occurrence only: ("abab", "ab", "X") gives "Xab".
    /// </summary>
    private string ReplaceFirst(string text, string search, string replace)
    {
        var pos = text.IndexOf(search, StringComparison.Ordinal);
        if (pos < 0)
        {
            return text;
        }
        return text.Substring(0, pos) + replace + text.Substring(pos + search.Length);
    }

    /// <summary>
    /// Replaces the last ordinal occurrence only: ("abab", "ab", "X") gives "abX".
    /// </summary>
    public static string ReplaceLast(string source, string find, string replace)
    {
        var place = source.LastIndexOf(find, StringComparison.Ordinal);

        if (place == -1)
        {
            return source;
        }

        return source.Remove(place, find.Length).Insert(place, replace);
    }

    private bool DoReplace(DatashortcutViewModel ds, List<DataShortcut> affectedShortcuts, ref bool? modifySourceFiles)
    {
        var oldName = ds.DataShortcut.Name;
        var oldFileName = Path.GetFileName(ds.DataShortcut.Filename);
        // Related shortcuts are gathered from the unmodified shortcut, before any rename changes
        // its name or source.
        var slaveDs = ds.DataShortcut.GetDatashortcutsWithSameSource();
        var childrenDs = ds.DataShortcut.GetChildrenDatashortcut();

        // With find "AB" and replacement "C", the name "AB_AB" becomes "C_AB" in prefix mode,
        // "AB_C" in suffix mode, and "C_C" otherwise, since string.Replace replaces every ordinal
        // occurrence.
        if (this.InNames)
        {
            if (this.OnlyPreffix)
            {
                ds.DataShortcut.Name = this.ReplaceFirst(ds.DataShortcut.Name, this.TextToFind, this.TextToReplaceWith);
            }
            else if (this.OnlySuffix)
            {
                ds.DataShortcut.Name = ReplaceLast(ds.DataShortcut.Name, this.TextToFind, this.TextToReplaceWith);
            }
            else
            {
                ds.DataShortcut.Name = ds.DataShortcut.Name.Replace(this.TextToFind, this.TextToReplaceWith);
            }
        }
        // Starts as the old file name, so it stays equal to it when file names are not processed.
        string referenceSourceFileName = oldFileName;
        if (this.InFileNames && oldFileName != null)
        {
            if (this.OnlyPreffix)
            {
                referenceSourceFileName = ReplaceFirst(oldFileName, this.TextToFind, this.TextToReplaceWith);
            }
            else if (this.OnlySuffix)
            {
                referenceSourceFileName = ReplaceLast(oldFileName, this.TextToFind, this.TextToReplaceWith);
            }
            else
            {
                referenceSourceFileName = oldFileName.Replace(this.TextToFind, this.TextToReplaceWith);
            }
        }
        // Skips a shortcut whose source was already repointed earlier in the same command because
        // it shares a source with one renamed before.
        if (oldFileName != referenceSourceFileName && !affectedShortcuts.Contains(ds.DataShortcut))
        {
            // A null value means the user has not been asked yet. The first rename prompts, and
            // the answer, passed by ref, applies to the rest of the command.
            if (!modifySourceFiles.HasValue)
            {
                var res = MessageWindow.Show(new MvModel{Caption = Localisation.Replace,
                    UpperText = Localisation.DoYouWantRenameSrcFiles,
                    DatashortcutList = new List<DataShortcut>{ds.DataShortcut},
                    Buttons = MessageBoxButton.YesNo,
                    Image = MessageBoxImage.Question});
                modifySourceFiles = res == MessageBoxResult.Yes;
            }
            if (modifySourceFiles == true)
            {
                // The local shortcut changes only if both Dms calls succeed. The new path keeps
                // the old directory, the cached moniker is invalidated, and shortcuts sharing the
                // source are repointed and recorded as affected.
                if (Dms.Provider.DocumentInfo.SetName(ds.DataShortcut.ReferenceODMAID, referenceSourceFileName) &&
                    Dms.Provider.DocumentInfo.SetFileName(ds.DataShortcut.ReferenceODMAID, referenceSourceFileName))
                {
                    ds.DataShortcut.SetSourceFileName(Path.Combine(Path.GetDirectoryName(ds.DataShortcut.Filename), referenceSourceFileName));
                    this.ProjectEditorViewModel.SelectedNode.ProjectModel
                        .InvalidateMoniker(ds.DataShortcut.ReferenceODMAID);
                    if (slaveDs.Any())
                    {
                        slaveDs.SetSourceBy(this.ProjectEditorViewModel.SelectedNode.ProjectModel.Document, ds.DataShortcut);
                        affectedShortcuts.AddRange(slaveDs);
                        this.ProjectEditorViewModel.UpdateAffectedModels(slaveDs);
                    }
                }
                else
                {
                    MessageWindow.Show(new MvModel { Caption = Localisation.Replace,
                        UpperText = Localisation.Cannot_change_the_file_name_for_Data_Shortcut_,
                        DatashortcutList = new List<DataShortcut>{ds.DataShortcut},
                        Buttons = MessageBoxButton.OK,
                        Image = MessageBoxImage.Error });
                }
            }

        }

        // The file name counts as changed only when the Dms rename succeeded, because Filename is
        // updated only in that branch.
        bool modifiedName = oldName != ds.DataShortcut.Name ||
                            oldFileName != Path.GetFileName(ds.DataShortcut.Filename);
        if (modifiedName)
        {
            ds.UpdateModel(true);
            if (childrenDs.Any())
            {
                // Children are re-parented to the renamed shortcut and their models refreshed.
                childrenDs.SetParentBy(ds.DataShortcut);
                this.ProjectEditorViewModel.UpdateAffectedModels(childrenDs);
            }
            ds.ProjectViewModel.IsModified = true;
        }
        return modifiedName;
    }

    public void ReplaceCmdExecute(object parameter)
    {
        List<DataShortcut> affectedShortcuts = new List<DataShortcut>();
        if (this.InFileNames)
        {
            // Cached source document monikers are reset before any file renaming, as DoReplace
            // relies on them.
            this.ProjectEditorViewModel.SelectedNode.ProjectModel.ResetSourceDocumentMonikers();
        }
        bool? modifySourceFiles = null;
        if (this.DoReplace(this.FoundShortcut, affectedShortcuts, ref modifySourceFiles))
        {
            // Steps back one because FindNext increments before reading. The next find then lands
            // on the same position, where the following match now sits if the renamed shortcut
            // stopped matching.
            this._foundIndex--;
        }
        if (modifySourceFiles == true)
        {
            // The project is saved only when the user agreed to rename source files.
            this.ProjectEditorViewModel.SaveProjectCmdExecute(null);
        }
        affectedShortcuts = affectedShortcuts.Distinct().ToList();
        if (affectedShortcuts.Any())
        {
            MessageWindow.Show(new MvModel{Caption = Localisation.Replace, 
                UpperText = string.Format(Localisation.Additionally_changed__0__affected_Data_Shortcuts,
                    affectedShortcuts.Count),
                DatashortcutList = affectedShortcuts,
                Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Information});
        }
    }

    public bool ReplaceCmdCanExecute(object parameter)
    {
        return this.FoundShortcut != null;
    }

    public void ReplaceAllCmdExecute(object parameter)
    {
        List<DatashortcutViewModel> foundShortcuts = this.AllMatched;
        if (foundShortcuts.Any() && this.InFileNames)
        {
            this.ProjectEditorViewModel.SelectedNode.ProjectModel.ResetSourceDocumentMonikers();
        }
        List<DataShortcut> affectedShortcuts = new List<DataShortcut>();
        var count = 0;
        bool? modifySourceFiles = null;
        foreach (var shortcut in foundShortcuts)
        {
            if (this.DoReplace(shortcut, affectedShortcuts, ref modifySourceFiles))
            {
                count++;
            }
        }
        if (modifySourceFiles == true)
        {
            this.ProjectEditorViewModel.SaveProjectCmdExecute(null);
        }
        affectedShortcuts = affectedShortcuts.Distinct().ToList();
        // Shortcuts that were themselves in the match list are removed, so only extra ones are
        // reported. For example, 4 matches with 3 renamed and 2 affected, one of them a match,
        // give a total of 3 + 1 = 4 and list 1 additional shortcut.
        affectedShortcuts.RemoveAll(ds => foundShortcuts.Select(dsvm => dsvm.DataShortcut).Contains(ds));
        string messageText = string.Format(Localisation.Changed__0__Data_Shortcut_s_, count + affectedShortcuts.Count);
        // With no extra shortcuts, only the total is shown; otherwise the upper text reports the
        // extra ones with their list and the total moves to the lower text.
        MessageWindow.Show(new MvModel { Caption = Localisation.Replace,
            UpperText = affectedShortcuts.Any() ? 
                string.Format(Localisation.AdditionallyChangedDs, affectedShortcuts.Count) : messageText,
            DatashortcutList = affectedShortcuts.Any() ? affectedShortcuts : null,
            LowerText = affectedShortcuts.Any() ? messageText : null,
            Buttons = MessageBoxButton.OK, Image = MessageBoxImage.Information});
    }

    public bool ReplaceAllCmdCanExecute(object parameter)
    {
        // Unlike FindNext, this ignores InNames and InFileNames; with both off, nothing matches
        // and the reported count is 0.
        return this.ProjectEditorViewModel.SelectedDatashorts.Any() && !string.IsNullOrEmpty(this.TextToFind);
    }
}
