/*
 * Holds the state of one data shortcut row while it is being resolved: the source file, a
 * destination path for each of two modes, and validation notes. A single flag picks the mode, and
 * ResolvedPath returns the path for that mode. Validate checks the source file on disk and, when
 * OdmaId is set, looks up monikers through WDManager.Dms; it stores any problem as a note string,
 * where empty means valid. Each note setter raises change notifications for the IsValid* and
 * ValidationNoteAll properties built from it. The browse commands call delegates set by the owning
 * DsResolveVm and raise PathChanged when one returns true. EditItem edits a copy in a
 * DsItemResolve dialog and copies it back only if the dialog is accepted.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Windows;
using CivilDataShortcut.Presentation;
using ProjectWise.Integrations.Common.IRS;
using ProjectWise.Integrations.Common.Utils;

namespace CivilDataShortcut.Presentation.DsResolve
{
  public sealed class DsResolveItemVm : PropertyObservable
  {
    #region Constants
    /// <summary>
    /// Backs both IsCreateNew and IsFromExisting, so the two always read as opposites; the default
    /// true makes ResolvedPath start as PathToNew.
    /// </summary>
    private bool _IsCreateNew = true;
    private string _odmaId = string.Empty;
    private string _localPath = string.Empty;
    private string _pwFolderPath = string.Empty;
    private string _pathExisting = string.Empty;
    private string _pathNew = string.Empty;
    private string _ResolvedPath = string.Empty;
    /// <summary>
    /// For each validation note, an empty string means the check passed, and any other text is the
    /// message to show.
    /// </summary>
    private string _ValidationNoteSrc = string.Empty;
    private string _ValidationNoteSrcFileName = string.Empty;
    private string _ValidationNoteDestFile = string.Empty;
    private string _ValidationNoteDestFolder = string.Empty;
    #endregion Constants

    #region Constructors
    /// <summary>
    /// Every command's CanExecute returns true. EditItem uses this constructor on its own to make a
    /// blank copy, which UpdateFrom then fills.
    /// </summary>
    public DsResolveItemVm()
    {
      ItemEdit = new ObservableCommand(
        prm => true,
        EditItem);
      BrowseToNew = new ObservableCommand(
        prm => true,
        ActBrowseToNew);
      BrowseToExisting = new ObservableCommand(
        prm => true,
        ActBrowseToExisting);
      BrowseToSource = new ObservableCommand(
        prm => true,
        ActBrowseToSource);
      WndTitle = LocalizedStrings.DsResolve_ResolveDataShortcut;
    }
    public DsResolveItemVm(DataShortcut ds)
      : this()
    {
      this.DataShortcut = ds;
      Name = ds.Name;
      Type = ds.Type.ToString();
      InitialFilePath = ds.Filename;
      // Assigning through the property also sets OrigFileName; InitialFilePath stays as loaded so
      // rows can still be matched after the source is re-browsed.
      OrigFilePath = InitialFilePath;
    }
    #endregion Constructors
    
    #region Properties and fields

    #region Commands
    public ObservableCommand ItemEdit { get; set; }
    public ObservableCommand BrowseToNew { get; set; }
    public ObservableCommand BrowseToExisting { get; set; }
    public ObservableCommand BrowseToSource { get; set; }
    #endregion Commands


    public Window Wnd { get; set; }
    public string WndTitle { get; set; }

    public DataShortcut DataShortcut { get; private set; }

    public string Name { get; set; }

    public string Type { get; set; }
    public string EditItemToolTip { get { return string.Format(LocalizedStrings.DsResolve_EditItemToolTip_0, Name); } }

    public string InitialFilePath { get; private set; }
    private string _origfilePath;
    public string OrigFilePath
    {
      get
      {
        return _origfilePath;
      }

      set
      {
        _origfilePath = value;
        OrigFileName = Path.GetFileName(_origfilePath);
        OnPropertyChanged("OrigFilePath");
        OnPropertyChanged("OrigFileName");
      }
    }

    public string OrigFileName { get; private set; }

    /// <summary>
    /// Notifications and Validate run only when true is assigned, and assigning false just flips
    /// the shared field. For that reason UpdateFrom and UpdatePathFrom switch modes by setting the
    /// true side of the pair.
    /// </summary>
    public bool IsCreateNew
    {
      get { return _IsCreateNew; }
      set
      {
        _IsCreateNew = value;
        if (value)
        {
          OnPropertyChanged("IsCreateNew");
          OnPropertyChanged("IsFromExisting");
          OnPropertyChanged("ResolvedPath");
          Validate();
        }
      }
    }
    public bool IsFromExisting
    {
      get { return !_IsCreateNew; }
      set
      {
        _IsCreateNew = !value;
        if (value)
        {
          OnPropertyChanged("IsCreateNew");
          OnPropertyChanged("IsFromExisting");
          OnPropertyChanged("ResolvedPath");
          Validate();
        }
      }
    }

    public string OdmaId
    {
      get { return _odmaId; }
      set
      {
        _odmaId = value;
      }
    }
    /// <summary>
    /// True when there is no OdmaId; in that case Validate skips the moniker checks and ValidateAll
    /// accepts a missing source.
    /// </summary>
    public bool IsResolveOnPw { get { return string.IsNullOrEmpty(OdmaId); } }

    public string LocalPath
    {
      get { return _localPath; }
      set
      {
        _localPath = value;
      }
    }
    public string PwFolderPath
    {
      get { return _pwFolderPath; }
      set
      {
        _pwFolderPath = value;
      }
    }

    /// <summary>
    /// Validate(false) runs before the notifications and is not silent, so a failing check shows a
    /// message box while the path is being set.
    /// </summary>
    public string PathToExisting
    {
      get { return _pathExisting; }
      set
      {
        _pathExisting = value;
        Validate(false);
        OnPropertyChanged("PathToExisting");
        OnPropertyChanged("ResolvedPath");
      }
    }
    /// <summary>
    /// Unlike PathToExisting, this setter does not revalidate.
    /// </summary>
    public string PathToNew
    {
      get { return _pathNew; }
      set
      {
        _pathNew = value;
        OnPropertyChanged("PathToNew");
        OnPropertyChanged("ResolvedPath");
      }
    }

    /// <summary>
    /// An empty result means the row is unresolved, which OK_Click in DsResolve warns about.
    /// </summary>
    public string ResolvedPath
    {
      get { return IsCreateNew ? PathToNew : PathToExisting; }
    }

    private bool _IsItemSelected;
    public bool IsItemSelected
    {
      get { return _IsItemSelected; }
      set
      {
        _IsItemSelected = value;
        OnPropertyChanged("IsItemSelected");
      }
    }

    public bool IsValidAll { get { return IsValidDestFile && IsValidDestFolder && IsValidSrc; } }
    /// <summary>
    /// Returns the first failing note in the order destination file, destination folder, source.
    /// For example, if the folder note is set and the file note is empty, the folder note is
    /// returned. When both destination notes are empty, the source note is returned as is.
    /// </summary>
    public string ValidationNoteAll
    {
      get
      {
        return IsValidDestFile
          ? (IsValidDestFolder
            ? ValidationNoteSrc : ValidationNoteDestFolder)
          : ValidationNoteDestFile;
      }
    }

    /// <summary>
    /// The source note counts only in create-new mode, because only that mode needs the original
    /// file to exist.
    /// </summary>
    public bool IsValidSrc { get { return !IsCreateNew || string.IsNullOrEmpty(ValidationNoteSrc); } }
    public string ValidationNoteSrc
    {
      get { return _ValidationNoteSrc; }
      set
      {
        _ValidationNoteSrc = value;
        OnPropertyChanged("IsValidSrc");
        OnPropertyChanged("ValidationNoteSrc");
        OnPropertyChanged("IsValidAll");
        OnPropertyChanged("ValidationNoteAll");
      }
    }

    /// <summary>
    /// The file-name check applies only in from-existing mode and is not part of IsValidAll, so a
    /// name mismatch is only a warning.
    /// </summary>
    public bool IsValidSrcFileName { get { return !IsFromExisting || string.IsNullOrEmpty(ValidationNoteSrcFileName); } }
    public string ValidationNoteSrcFileName
    {
      get { return _ValidationNoteSrcFileName; }
      set
      {
        _ValidationNoteSrcFileName = value;
        OnPropertyChanged("IsValidSrcFileName");
        OnPropertyChanged("ValidationNoteSrcFileName");
      }
    }

    public bool IsValidDestFile { get { return string.IsNullOrEmpty(ValidationNoteDestFile); } }
    public string ValidationNoteDestFile
    {
      get { return _ValidationNoteDestFile; }
      set
      {
        _ValidationNoteDestFile = value;
        OnPropertyChanged("IsValidDestFile");
        OnPropertyChanged("ValidationNoteDestFile");
        OnPropertyChanged("IsValidAll");
        OnPropertyChanged("ValidationNoteAll");
      }
    }

    public bool IsValidDestFolder { get { return string.IsNullOrEmpty(ValidationNoteDestFolder); } }
    public string ValidationNoteDestFolder
    {
      get { return _ValidationNoteDestFolder; }
      set
      {
        _ValidationNoteDestFolder = value;
        OnPropertyChanged("IsValidDestFolder");
        OnPropertyChanged("ValidationNoteDestFolder");
        OnPropertyChanged("IsValidAll");
        OnPropertyChanged("ValidationNoteAll");
      }
    }
    #endregion Properties and fields
    
    #region Actions
    /// <summary>
    /// Validate is called silently so that a message box can appear at most once, here. If the row
    /// failed on its source and has no OdmaId, the source note is cleared and the row counts as
    /// valid. With no OdmaId the moniker checks are skipped, so in that case the source is the only
    /// check that can have failed.
    /// </summary>
    public bool ValidateAll(bool silent = true)
    {
      bool rslt = Validate();
      if (!rslt && !IsValidSrc && string.IsNullOrEmpty(OdmaId))
      {
        // this is DS source - does not need to exist on this path, as there may be DS resolved in ProjectWise
        ValidationNoteSrc = string.Empty;
        return true;
      }

      if (!silent && !rslt)
      {
        System.Windows.MessageBox.Show(ValidationNoteAll,
          LocalizedStrings.DsResolve_ResolveDataShortcut,
          MessageBoxButton.OK, MessageBoxImage.Hand);
      }
      return rslt;
    }
    /// <summary>
    /// With silent false, the first failing check shows a message box and returns false straight
    /// away. With silent true, every check runs and the notes build up. Notes are cleared only when
    /// all checks pass, so a failing run keeps notes left by earlier runs.
    /// </summary>
    public bool Validate(bool silent = true)
    {
      bool rslt = true;

      if (IsCreateNew)
      {
        if (!File.Exists(OrigFilePath))
        {
          ValidationNoteSrc = LocalizedStrings.DsResolveValidate_SourceNotExists_ + OrigFilePath;
          if (!silent)
          {
            System.Windows.MessageBox.Show(ValidationNoteSrc,
              LocalizedStrings.DsResolve_ResolveDataShortcut,
              MessageBoxButton.OK, MessageBoxImage.Hand);
            return false;
          }
          else
          {
            rslt = false;
          }
        }
      }
      else if (IsFromExisting && !string.IsNullOrEmpty(ResolvedPath)) // for existing DS we warn that file name changed
      {
        // Keeps the text after the last backslash or slash. For example, "C:\a\Road.xml" gives
        // "Road.xml". With no separator, LastIndexOfAny returns -1 and the whole string is kept.
        string a = ResolvedPath.Substring(ResolvedPath.LastIndexOfAny(new char[] {'\\', '/'}) + 1);
        if (!OrigFileName.Equals(a, StringComparison.OrdinalIgnoreCase))
        {
          // Sets only the warning note and leaves rslt unchanged.
          ValidationNoteSrcFileName = LocalizedStrings.DsResolve_DifferentSourceNameWarn;
        }
        else
        {
          ValidationNoteSrcFileName = string.Empty;
        }
      }

      if (IsCreateNew)
      {
        if (!string.IsNullOrEmpty(OdmaId))
        {
          // In create-new mode the destination folder must resolve to a moniker, and a null or
          // empty result marks the folder invalid.
          string o = WDManager.Dms.GetFolderMoniker(OdmaId);
          if (string.IsNullOrEmpty(o))
          {
            ValidationNoteDestFolder = LocalizedStrings.DsResolveValidate_DestDirNotExists_ + Environment.NewLine + ResolvedPath;
            if (!silent)
            {
              System.Windows.MessageBox.Show(ValidationNoteDestFolder,
                LocalizedStrings.DsResolve_ResolveDataShortcut,
                MessageBoxButton.OK, MessageBoxImage.Hand);
              return false;
            }
            else
            {
              rslt = false;
            }
          }
        }
      }
      else
      {
        if (!string.IsNullOrEmpty(OdmaId))
        {
          // In from-existing mode the chosen file itself must resolve to a moniker.
          string o = WDManager.Dms.GetFileMoniker(OdmaId);
          if (string.IsNullOrEmpty(o))
          {
            ValidationNoteDestFile = LocalizedStrings.DsResolveValidate_DestFileNotExists_ + Environment.NewLine + ResolvedPath;
            if (!silent)
            {
              System.Windows.MessageBox.Show(ValidationNoteDestFile,
                LocalizedStrings.DsResolve_ResolveDataShortcut,
                MessageBoxButton.OK, MessageBoxImage.Hand);
              return false;
            }
            else
            {
              rslt = false;
            }
          }
        }
      }

      if (rslt)
      {
        // The file-name warning note is not cleared here.
        ValidationNoteSrc = string.Empty;
        ValidationNoteDestFile = string.Empty;
        ValidationNoteDestFolder = string.Empty;
      }
      return rslt;
    }
    /// <summary>
    /// Works on a copy so that cancelling the dialog leaves this row untouched. The copy is
    /// validated first so the dialog opens with current notes, and on acceptance UpdateFrom copies
    /// the values back and revalidates.
    /// </summary>
    private void EditItem(object prm)
    {
      var itemvm = new DsResolveItemVm(); // new item
      itemvm.UpdateFrom(this); // copy value from current
      itemvm.Validate();

      DsItemResolve dlg = new DsItemResolve();
      dlg.VM = itemvm;          // set from current
      itemvm.Wnd = dlg;

      if (Wnd != null) dlg.Owner = Wnd;
      if (true == dlg.ShowDialog())  // if edited and saved
      {
        UpdateFrom(itemvm, true);   // save value to current
      }
    }

    /// <summary>
    /// Lets the user select a new target file for the Data Shortcut
    /// </summary>
    /// <param name="prm"></param>
    private void ActBrowseToNew(object prm)
    {
      // Does nothing if no delegate is set; PathChanged fires only when the delegate reports that
      // a path was picked.
      if (RebrowseToNew != null && RebrowseToNew(Wnd, this))
      {
        if (PathChanged != null)
          PathChanged(this);
      }
    }

    private void ActBrowseToExisting(object prm)
    {
      if (RebrowseToExisting != null && RebrowseToExisting(Wnd, this))
      {
        if (PathChanged != null)
          PathChanged(this);
      }
    }

    private void ActBrowseToSource(object prm)
    {
      if (RebrowseToSource != null && RebrowseToSource(Wnd, this))
      {
        // A newly chosen source replaces whatever made the previous one fail.
        ValidationNoteSrc = string.Empty;
        if (PathChanged != null)
          PathChanged(this);
      }
    }

    /// <summary>
    /// Each value is assigned only when it differs, so setters that notify or validate run only on
    /// real changes. OdmaId and LocalPath come along only when a destination path changed. The
    /// browse delegates are always copied, which lets the EditItem copy reach the owner's browse
    /// logic.
    /// </summary>
    public void UpdateFrom(DsResolveItemVm item, bool revalidateAll = false)
    {
      if (Name != item.Name)
        Name = item.Name;
      if (Type != item.Type)
        Type = item.Type;

      if (InitialFilePath != item.InitialFilePath)
        InitialFilePath = item.InitialFilePath;
      if (OrigFilePath != item.OrigFilePath)
        OrigFilePath = item.OrigFilePath;

      if (IsCreateNew != item.IsCreateNew)
      {
        if (item.IsCreateNew)
          IsCreateNew = true;
        else
          IsFromExisting = true;
      }

      // Set when either destination path changed, so PathChanged fires at most once for the whole
      // update.
      bool bRev = false;
      if (PathToExisting != item.PathToExisting)
      {
        OdmaId = item.OdmaId;
        LocalPath = item.LocalPath;
        PathToExisting = item.PathToExisting;
        bRev = true;
      }
      if (PathToNew != item.PathToNew)
      {
        OdmaId = item.OdmaId;
        LocalPath = item.LocalPath;
        PwFolderPath = item.PwFolderPath;
        PathToNew = item.PathToNew;
        bRev = true;
      }

      RebrowseToNew = item.RebrowseToNew;
      RebrowseToExisting = item.RebrowseToExisting;
      RebrowseToSource = item.RebrowseToSource;
      if (bRev)
      {
        if (PathChanged != null)
          PathChanged(this);
      }

      if (revalidateAll)
      {
        ValidateAll(true);
      }
    }

    /// <summary>
    /// Applies another row's destination. It copies only the path for that row's mode and never
    /// raises PathChanged, so applying a path to matching rows does not set off another apply-to
    /// dialog. The final ValidateAll is silent.
    /// </summary>
    public void UpdatePathFrom(DsResolveItemVm item)
    {
      if (IsCreateNew != item.IsCreateNew)
      {
        if (item.IsCreateNew)
          IsCreateNew = true;
        else
          IsFromExisting = true;
      }

      LocalPath = item.LocalPath;
      if (OrigFilePath != item.OrigFilePath)
        OrigFilePath = item.OrigFilePath;
      if (item.IsCreateNew)
      {
        OdmaId = item.OdmaId;
        PathToNew = item.PathToNew;
        PwFolderPath = item.PwFolderPath;
      }
      else
      {
        OdmaId = item.OdmaId;
        PathToExisting = item.PathToExisting;
      }

      ValidateAll(true);
    }

    /// <summary>
    /// Event to notify DsResolveVm that the destination path of this item changed
    /// </summary>
    [SuppressMessage("Microsoft.Design", "CA1009:DeclareEventHandlersCorrectly")]
    public event Action<DsResolveItemVm> PathChanged;

    /// <summary>
    /// Assigned by DsResolveVm; each receives the owner window and this row and returns true if the
    /// user chose a path.
    /// </summary>
    public System.Func<Window, DsResolveItemVm, bool> RebrowseToNew;
    public System.Func<Window, DsResolveItemVm, bool> RebrowseToExisting;
    public System.Func<Window, DsResolveItemVm, bool> RebrowseToSource;
    #endregion Actions
  }
}
