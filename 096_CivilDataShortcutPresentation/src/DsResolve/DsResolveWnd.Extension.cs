using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using CivilDataShortcut.Presentation;
using ProjectWise.Integrations.Common.Utils;

namespace CivilDataShortcut.Presentation.DsResolve
{
  public class DsResolveVm : PropertyObservable
  {
    /// <summary>
    /// This is the window itself required to perform UI related tasks such as displaying message boxes, etc.
    /// </summary>
    public Window Wnd { get; set; }
    public string WndTitle { get; set; }

    DataShortcutProject _dsp;
    public bool IsCancelImport { get; set; }

    public List<DsResolveItemVm> Items { get; private set; }

    public DsResolveVm(DataShortcutProject dsp, List<DsResolveItemVm> items, DsResolve dlg,
      System.Func<Window, DsResolveItemVm, bool> rebrowseToNew,
      System.Func<Window, DsResolveItemVm, bool> rebrowseToExisting)
    {
      Wnd = dlg;
      WndTitle = LocalizedStrings.DsResolve_ResolveDataShortcuts;
      _dsp = dsp;
      this.Items = items;
      foreach (var i in Items)
      {
        i.Wnd = Wnd;
        i.PathChanged += OnPathChanged;
        i.RebrowseToNew = rebrowseToNew;
        i.RebrowseToExisting = rebrowseToExisting;
        i.RebrowseToSource = BrowseToSource;
        i.ValidateAll();
      }
    }

    string _defaultSourceFolder;
    private bool BrowseToSource(Window wnd, DsResolveItemVm iVm)
    {
      var dlgOpen = new OpenFileDialog();
      dlgOpen.Title = LocalizedStrings.DsResolve_BrowseToSourceFile;
      dlgOpen.InitialDirectory = _defaultSourceFolder ?? _dsp.Folder;
      dlgOpen.FileName = iVm.OrigFileName; // initial browse with name from DS
      dlgOpen.ShowHelp = true;
      if (DialogResult.OK == dlgOpen.ShowDialog((wnd ?? Wnd).Get32Wnd()))
      {
        var p = dlgOpen.FileName;
        if (Path.GetFileName(p).ToLower() != iVm.OrigFileName.ToLower())
        {
          // warn if new file name is different
          if (MessageBoxResult.Yes !=
            System.Windows.MessageBox.Show(LocalizedStrings.DsResolve_DifferentSourceNameWarn +
              Environment.NewLine +
              Environment.NewLine +
              LocalizedStrings.DsResolve_DifferentSourceNameWarnAsk,
            LocalizedStrings.DsResolve_ResolveDataShortcut,
            MessageBoxButton.YesNo,
            MessageBoxImage.Exclamation))
            return false;


          // keep the target name in line with the new source name
          if (!string.IsNullOrEmpty(iVm.PathToNew))
          {
            int i = iVm.PathToNew.LastIndexOf("\\");
            if (i >= 0)
            {
              iVm.PathToNew = iVm.PathToNew.Substring(0, i + 1) + Path.GetFileName(p);
            }
          }
        }

        iVm.OrigFilePath = p;
        _defaultSourceFolder = Path.GetDirectoryName(p);
        return true;
      }
      return false;
    }

    /// <summary>
    /// Invoked when any destination path for item is change - which items should
    /// change this path too points to originally selected item we are about to change
    /// </summary>
    /// <param name="item"></param>
    private void OnPathChanged(DsResolveItemVm item)
    {
      // select items which InitialFilePath matches, and which are not same row
      var items = Items.Where(i => (i.InitialFilePath == item.InitialFilePath && !ReferenceEquals(i, item))).ToList();

      // Show dialog only if there are initial item(s) matches
      // show "change other items?" dialog infrastructure is helpful here as well
      if (items.Any())
      {
        DsResolveApplyTo dlg = new DsResolveApplyTo();
        DsResolveApplyToVm vm = new DsResolveApplyToVm(items);
        dlg.VM = vm;
        if (Wnd != null)
          dlg.Owner = Wnd;
        dlg.ShowDialog();

        foreach (var it in items.Where(i => i.IsItemSelected))
        {
          it.UpdatePathFrom(item);
        }
      }
    }

    public void SetCreateAll()
    {
      bool first = true;
      string source_pw = null;
      string dest_pw = null;
      string dest_local = null;
      string source_pw_folder = null;
      string dest_folder = null;
      Dictionary<string, string> _renameMaps = new Dictionary<string, string>();  // OldFilePath->NewFilePath

      foreach (var dar in Items)
      {
        if (first)
        {
          if (!dar.RebrowseToNew(Wnd, dar))
          {
            return;
          }
          dest_pw = dar.OdmaId;
          dest_local = dar.LocalPath;
          source_pw_folder = dar.PwFolderPath;
          dest_folder = dar.PathToNew.Substring(0, dar.PathToNew.Length - dar.OrigFileName.Length);
          first = false;
          if (!dar.Validate() && !File.Exists(dar.OrigFilePath))
          {
            string oldpath = dar.OrigFilePath;
            if (!BrowseToSource(Wnd, dar))
            {
              return;
            }
            source_pw = dar.OrigFilePath;
            _renameMaps[oldpath] = source_pw;
          }
        }
        else
        {
          dar.IsCreateNew = true;
          dar.OdmaId = dest_pw;
          dar.LocalPath = dest_local;
          dar.PwFolderPath = source_pw_folder;

          if (!File.Exists(dar.OrigFilePath))
          {
            string fileName = dar.OrigFileName;
            dar.PathToNew = dest_folder + fileName;
            if (string.IsNullOrEmpty(source_pw))  // external source - choose new one
            {
              string oldpath = dar.OrigFilePath;
              if (!BrowseToSource(Wnd, dar))
              {
                return;
              }
              source_pw = dar.OrigFilePath;
              _renameMaps[oldpath] = source_pw;
              dar.PathToNew = dest_folder + dar.OrigFileName;
              continue;
            }
            else  // renames map processing
            {
              if (_renameMaps.ContainsKey(dar.OrigFilePath))
              {
                dar.OrigFilePath = _renameMaps[dar.OrigFilePath];
                dar.PathToNew = dest_folder + dar.OrigFileName;
              }
              else
              {
                // otherwise - try to locate the file next to the chosen source
                var p = Path.Combine(Path.GetDirectoryName(source_pw), fileName);
                if (File.Exists(p))
                {
                  dar.OrigFilePath = p;
                  dar.PathToNew = dest_folder + dar.OrigFileName;
                }
              }
            }
          }
          else
          {
            dar.PathToNew = dest_folder + dar.OrigFileName;
          }
        }
        dar.ValidateAll();
      }
    }
  }
}
