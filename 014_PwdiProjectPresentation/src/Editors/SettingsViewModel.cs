/*
 * Holds the settings dialog's choices for the default project source and the size of the recent
 * list. The constructor reads both from the persisted application settings, matching the stored
 * integer against each offered item's source type. ApplySettings writes the current selections
 * back and saves them, so changes persist only once it is called.
 */
using System.Collections.Generic;
using System.Linq;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
  public class SettingsViewModel : PropertyObservable
  {
    /// <summary>
    /// Sizes offered for the recent list; the stored MaxListSize is copied as is, without checking
    /// it against these.
    /// </summary>
    private readonly List<int> _numberOfItemsValues = new List<int> { 5, 10, 15, 25 };

    private readonly List<DefSourceItem> _defaultSourceItemsValues = new List<DefSourceItem>
    {
      new DefSourceItem { Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_Do_Not_Use, SourceType = SourceType.NotSet},
      new DefSourceItem { Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_CONNECT, SourceType = SourceType.Connect},
      new DefSourceItem { Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_ProjectWise, SourceType = SourceType.ProjectWise}
    };
    private DefSourceItem _selectedSourceItem;
    private int _selectedRecentListSize;

    public SettingsViewModel()
    {
      // When no offered item has the stored source type, FirstOrDefault leaves SelectedSource
      // null.
      SelectedSource = AllowedSources.FirstOrDefault(s => (int) s.SourceType == Properties.Settings.Default.DefaultProjectSource);
      SelectedRecentListSize = Properties.Settings.Default.MaxListSize;
    }

    public void ApplySettings()
    {
      Properties.Settings.Default.DefaultProjectSource = (int) SelectedSource.SourceType;
      Properties.Settings.Default.MaxListSize = SelectedRecentListSize;
      Properties.Settings.Default.Save();
    }

    public List<DefSourceItem> AllowedSources {
        get { return _defaultSourceItemsValues;}
    }

    public DefSourceItem SelectedSource
    {
      set { _selectedSourceItem = value; }
      get { return _selectedSourceItem; }
    }

    public List<int> AllowedRecentListSizes
    {
      get { return _numberOfItemsValues;}

    }

    public int SelectedRecentListSize
    {
      set { _selectedRecentListSize = value; }
      get { return _selectedRecentListSize; }
    }

    public bool ProjectCanBeHostedOnShare { get; set; }
  }
}
