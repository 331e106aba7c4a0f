/*
 * Hooks into a running export dialog found through reflection, so that a service object can offer
 * DMS folders. It replaces the dialog's folder-picker click handlers and wraps its settings and
 * export buttons with extra handlers. SubscribeEvents must run first: it stores the services,
 * registers the settings-window hook, swaps the handlers and remembers the hooked window. The
 * folder handlers either replay the saved original handlers or write the chosen path into the
 * dialog's view model, then show a moniker label in place of the path text box. After an export
 * that was not cancelled, each output file under a DMS-looking folder is moved there if needed and
 * imported.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Ink;
using System.Windows.Controls;
using System.IO;

namespace CivilDataShortcut.Presentation
{
  public class ExportHook : ReflectionHelper
  {
    /// <summary>
    /// Created on the first read of Instance and reused after that.
    /// </summary>
    static private ExportHook m_instance;
    static public ExportHook Instance
    {
      get
      {
        if (m_instance == null)
        {
          m_instance = new ExportHook();
        }
        return m_instance;
      }
    }

    public ExportHook()
    {
    }

    /// <summary>
    /// Reads the dialog window from a static non-public field of the extension's application type.
    /// Returns null when that type is not loaded.
    /// </summary>
    private object GetMainDialog()
    {
      Type t = FindType("Autodesk.Civil.AeccExportToDwgDgn.ExtensionApplication", "AeccExportToDwgDgn");

      if (t == null)
      {
        return null;
      }

      return GetStaticField(t, "mainWind");
    }

    /// <summary>
    /// The view model is the dialog's DataContext, and every property accessor below reads through
    /// it. With no dialog this returns null, and those accessors then throw inside the callers' try
    /// blocks.
    /// </summary>
    private object GetViewModel()
    {
      object mainDialog = GetMainDialog();
      if (mainDialog == null)
      {
        return null;
      }

      return GetProperty(mainDialog, "DataContext");
    }

    /// <summary>
    /// Maps original output names to resolved names, read from a static field of the export
    /// utilities type. Export_AfterClick walks only its values.
    /// </summary>
    private Dictionary<string, string> GetOutputFilesMap()
    {
      Type t = FindType("Autodesk.Civil.AeccExportToDwgDgn.Source.Utils", "AeccExportToDwgDgn");

      if (t == null)
      {
        return null;
      }

      return GetStaticField(t, "OriginalNameResolvedName_Map") as Dictionary<string, string>;
    }
    /// <summary>
    /// Registered with the global window listener, and given the same services in SubscribeEvents.
    /// </summary>
    SettingsWindowHook m_hookHandler = new SettingsWindowHook();

    IExportServices m_services;
    /// <summary>
    /// The folder buttons' original Click handlers, removed from the buttons and kept so they can
    /// be replayed when integration is off or the user picks a folder from disk.
    /// </summary>
    RoutedEventHandlerInfo[] m_OriginaSelectDestinationHandler;
    RoutedEventHandlerInfo[] m_OriginaSelectSourceHandler;
    /// <summary>
    /// The dialog already hooked. It is compared by reference, so a repeated call for the same
    /// window does nothing.
    /// </summary>
    object m_HookedWindow;
    
    public void SubscribeEvents(IExportServices services)
    {
      object mainDialog = GetMainDialog();

      // This also returns when both values are null, that is, when there is no dialog and nothing
      // has been hooked yet.
      if (m_HookedWindow == mainDialog)
      {
        return;
      }

      m_services = services;
      m_hookHandler.m_services = services;

      // The Contains check keeps the hook from being added twice across dialogs.
      if (!WpfWindowHookListener.Hooks.Contains(m_hookHandler))
      {
        WpfWindowHookListener.Hooks.Add(m_hookHandler);
      }

      try
      {
        // The field names and the Uid "Button_1" must match the dialog's internals. A missing one
        // throws into the catch and leaves m_HookedWindow unset, so the next call tries again.
        object selectDestFolder = GetField(mainDialog, "SelectDestFolder");
        m_OriginaSelectDestinationHandler = OverloadRoutedEvent(selectDestFolder, "Click", new RoutedEventHandler(SelectDestFolder_Click));

        object selectSourceFolder = GetField(mainDialog, "SelectSourceFolder");
        m_OriginaSelectSourceHandler = OverloadRoutedEvent(selectSourceFolder, "Click", new RoutedEventHandler(SelectSourceFolder_Click));

        object exportSettings = GetField(mainDialog, "ExportSettings");
        SubscribeRoutedEvent(exportSettings, "Click", new RoutedEventHandler(ExportSettings_BeforeClick), new RoutedEventHandler(ExportSettings_AfterClick));

        object exportButtonCloseOnComplete = FindChild(mainDialog as UIElement, "Button_1");
        SubscribeRoutedEvent(exportButtonCloseOnComplete, "Click", new RoutedEventHandler(Export_BeforeClick), new RoutedEventHandler(Export_AfterClick));

        // Set only after all four buttons are wired.
        m_HookedWindow = mainDialog;

        // Shows labels at once if the dialog's starting folders already map to monikers.
        if (services.IsIntegrationEnabled())
        {
           UpdateDestinationPath();
           UpdateSourcePath();
        }
      }
      catch (Exception x)
      {
        WDManager.WriteError(x.Message);
      }
    }

    protected bool CanceledByUser
    {
      get
      {
        object viewModel = GetViewModel();
        return (bool)GetProperty(viewModel, "CanceledByUser");

      }
    }

    protected string SourceFolder
    {
      get
      {
        object viewModel = GetViewModel();
        return (string)GetProperty(viewModel, "SourceFolder");

      }
      set
      {
        object viewModel = GetViewModel();
        SetProperty(viewModel, "SourceFolder", value);

      }
    }

    protected string DestinationFolder
    {
      get
      {
        object viewModel = GetViewModel();
        return (string)GetProperty(viewModel, "DestinationFolder");

      }
      set
      {
        object viewModel = GetViewModel();
        SetProperty(viewModel, "DestinationFolder", value);

      }
    }

    protected bool IncludeSubFolders
    {
      get
      {
        object viewModel = GetViewModel();
        return (bool)GetProperty(viewModel, "IncludeSubFolders");

      }
      set
      {
        object viewModel = GetViewModel();
        SetProperty(viewModel, "IncludeSubFolders", value);

      }
    }

    /// <summary>
    /// Looks up a control of the hooked dialog by Uid. Returns null before hooking, when nothing
    /// matches, or when the match is of another type.
    /// </summary>
    private T GetChild<T>(string Uid) where T : UIElement
    {
      if (m_HookedWindow == null)
      {
        return null;
      }

      return FindChild(m_HookedWindow as UIElement, Uid) as T;
    }

    /// <summary>
    /// Turns forward slashes into backslashes, then collapses one level of doubled backslashes. For
    /// example, "a//b" becomes "a\\b" and then "a\b".
    /// </summary>
    string NormilizePath(string path)
    {
      return path.Replace(@"/", @"\").Replace(@"\\", @"\");
    }

    /// <summary>
    /// With integration off, only the original handler runs. Otherwise the services' folder picker
    /// is shown: FromDisk replays the original handler, OK stores the normalized path, and every
    /// result refreshes the label.
    /// </summary>
    void SelectDestFolder_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (!m_services.IsIntegrationEnabled())
        {
          Execute(m_OriginaSelectDestinationHandler, sender, e);
          return;
        }

        string path;
        PwDialogResult result = m_services.SelectFolder(DestinationFolder, false, out path);

        if (result == PwDialogResult.FromDisk)
        {
          Execute(m_OriginaSelectDestinationHandler, sender, e);
        }
        else if (result == PwDialogResult.OK)
        {
          DestinationFolder = NormilizePath(path);
        }
        this.UpdateDestinationPath();
      }
      catch (Exception x)
      {
        WDManager.WriteError(x.Message);
      }
    }

    /// <summary>
    /// A non-empty moniker for the destination folder replaces the text box with a label showing
    /// it; an empty one restores the text box.
    /// </summary>
    private void UpdateDestinationPath()
    {
      string dest = m_services.GetDmsMonikerByFolderPath(DestinationFolder);

      if (!string.IsNullOrEmpty(dest))
      {
        CreateChildText(GetChild<StackPanel>("StackPanel_7"), GetChild<TextBox>("DestFolderText"), dest);
      }
      else
      {
        RemoveChildText(GetChild<StackPanel>("StackPanel_7"), GetChild<TextBox>("DestFolderText"));
      }
    }

    void SelectSourceFolder_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (!m_services.IsIntegrationEnabled())
        {
          Execute(m_OriginaSelectSourceHandler, sender, e);
          return;
        }

        string path;
        PwDialogResult result = m_services.SelectFolder(SourceFolder, true, out path);

        if (result == PwDialogResult.FromDisk)
        {
          Execute(m_OriginaSelectSourceHandler, sender, e);
        }
        else if (result == PwDialogResult.OK)
        {
          SourceFolder = NormilizePath(path);
        }
        this.UpdateSourcePath();
      }
      catch (Exception x)
      {
        WDManager.WriteError(x.Message);
      }
    }

    /// <summary>
    /// While a moniker is shown, IncludeSubFolders is forced off and its check box is disabled;
    /// without one the check box is enabled again.
    /// </summary>
    private void UpdateSourcePath()
    {
      string source = m_services.GetDmsMonikerByFolderPath(SourceFolder);

      if (!string.IsNullOrEmpty(source))
      {
        CreateChildText(GetChild<StackPanel>("StackPanel_6"), GetChild<TextBox>("SourceFolderText"), source);
        this.IncludeSubFolders = false;
        this.GetChild<CheckBox>("IncludeSubFoldersCheckBox").IsEnabled = false;
      }
      else
      {
        RemoveChildText(GetChild<StackPanel>("StackPanel_6"), GetChild<TextBox>("SourceFolderText"));
        this.GetChild<CheckBox>("IncludeSubFoldersCheckBox").IsEnabled = true;
      }
    }

    /// <summary>
    /// Runs before the button's original handlers, so the services' hook is active while those
    /// handlers run. ExportSettings_AfterClick turns the hook off again after them.
    /// </summary>
    void ExportSettings_BeforeClick(object sender, RoutedEventArgs e)
    {
      if (m_services.IsIntegrationEnabled())
      {
        m_services.IntegrateFileSelection();
        m_services.EnableHook();
      }
    }

    void ExportSettings_AfterClick(object sender, RoutedEventArgs e)
    {
      if (m_services.IsIntegrationEnabled())
      {
        m_services.Reset();
        m_services.DisableHook();
      }
    }

    void Export_BeforeClick(object sender, RoutedEventArgs e)
    {
    }

    /// <summary>
    /// Returns the parent of the deepest path, starting with path itself, that looks like a DMS
    /// path. For example, if only "C:\a\b" passes, then "C:\a\b\f.dwg" gives "C:\a". Returns null
    /// once a root is reached with no match.
    /// </summary>
    private string GetLooksLikeDmsParentFolder(string path)
    {
      string dir = Path.GetDirectoryName(path);
      if (string.IsNullOrEmpty(dir))
      {
        return null;
      }

      if (WDManager.LooksLikeDmsPath(path))
      {
        return dir;
      }
      else
      {
        return GetLooksLikeDmsParentFolder(dir);
      }
    }

    /// <summary>
    /// Acts only after a non-cancelled export with integration on. A DMS-looking output path is
    /// used where it is. Any other file is moved into the folder GetLooksLikeDmsParentFolder finds,
    /// and is skipped with an error if a file of that name already exists there.
    /// </summary>
    void Export_AfterClick(object sender, RoutedEventArgs e)
    {
      try
      {
        if (!CanceledByUser && m_services.IsIntegrationEnabled())
        {


          Dictionary<string, string> mapOriginalFiles = GetOutputFilesMap();

          if (mapOriginalFiles == null)
          {
            return;
          }

          foreach (string pw_path in mapOriginalFiles.Values)
          {
            // Stays empty when no DMS folder is found or the move fails, which skips the import
            // below.
            string copiedPath = "";
            if (WDManager.LooksLikeDmsPath(pw_path))
            {
              copiedPath = pw_path;
            }
            else
            {
              string dmsParentFolder = GetLooksLikeDmsParentFolder(pw_path);

              if (!string.IsNullOrEmpty(dmsParentFolder))
              {
                string fullCopy = Path.Combine(dmsParentFolder, Path.GetFileName(pw_path));

                if (File.Exists(fullCopy))
                {
                  WDManager.WriteError("Cannot export:" + Path.GetFileName(pw_path) + " because it is already exist in targed PW folder");
                  continue;
                }

                try
                {
                  File.Move(pw_path, fullCopy);
                  copiedPath = fullCopy;
                }
                catch (Exception x)
                {
                  WDManager.WriteError(x.Message);
                }
              }
            }

            if (copiedPath != "" && File.Exists(copiedPath))
            {
              // A moved file keeps its name, so checking pw_path is enough. For example, a
              // 128-character name shows a message box, deletes the file and goes on to the next
              // one.
              if (Path.GetFileName(pw_path).Length > 127)
              {
                MessageBox.Show(string.Format(LocalizedStrings.FileNameTooLong, pw_path), LocalizedStrings.PWError, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                try
                {
                  File.Delete(copiedPath);
                  continue;
                }
                catch (Exception x)
                {
                  WDManager.WriteError(x.Message);
                  continue;
                }
              }

              string object_id = null;
              string dmsPathWithMoniker = WDManager.Dms.GetDmsLocationByFolderPath(copiedPath, out object_id);

              // A null or empty location means the file maps to no DMS folder and is not imported.
              if (!string.IsNullOrEmpty(dmsPathWithMoniker))
              {
                WDManager.Dms.ImportDocument(dmsPathWithMoniker, copiedPath, false, false, true);
              }
            }
          }
        }
      }
      catch (Exception x)
      {

        WDManager.WriteError(x.Message);

      }
    }

  }
}
