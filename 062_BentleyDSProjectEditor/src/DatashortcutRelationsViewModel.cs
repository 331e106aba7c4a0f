/*
 * Builds the relations view over the dependency items of a DependencyCollector. It derives a
 * caption from whichever root the collector holds, exposes the items with a text filter, and
 * provides a find command that moves the data grid's selection through matching rows. Each filter
 * setter raises RequestUpdateFilter only on a real change, so the view knows when to re-filter. A
 * Grouping change rebuilds the caption and then raises GroupingChanged. Datagrid must be assigned
 * before a find runs, because the find both reads and sets its selection.
 */
namespace Bentley.DSProjectEditor;
using System.Linq;
using System.Windows.Controls;
using System.Windows;
using System;
using System.Collections.Generic;
using CivilDataShortcut;
using GraphX.Controls;

public class DatashortcutRelationsViewModel
{
    /// <summary>
    /// Assigned from outside the class; FindShortcutCmdExecute dereferences it without a null
    /// check.
    /// </summary>
    public DataGrid Datagrid;
    public DatashortcutRelationsViewModel(DependencyCollector collector)
    {
        this.Collector = collector;

        // Set through the property, so with no text filter flags chosen by the user, a filter text
        // must appear in the data shortcut name for a row to pass.
        this.FilterDatashortcuts = true;

        this.FindShortcutCmd = new RelayCommand(this.FindShortcutCmdCanExecute, this.FindShortcutCmdExecute);
        this.ShowGraphCmd = new RelayCommand(this.ShowGraphCmdCanExecute, this.ShowGraphCmdExecute);

        // Runs after Collector is assigned because UpdateCaption reads it.
        this.UpdateCaption();
    }

    /// <summary>
    /// The first matching root wins: root project, then root document, then a non-empty root data
    /// shortcut list, then working scope. For example, one root shortcut named "X" gives the
    /// single-shortcut wording plus "X", while three give the plural wording with ObjectName "3"
    /// plus its suffix.
    /// </summary>
    internal void UpdateCaption()
    {
        if (this.Collector.RootProject != null)
        {
            this.RelationsType =
                this.Collector.IncludeUsages ? Localisation.Relations_for_project_ :
                Localisation.Content_of_project__;
            this.ObjectName = this.Collector.RootProject.Name +
                this.Collector.RootProject.ODMAID.GetVersionSuffix();
            return;
        }
        if (this.Collector.RootDocumentOdmaid != null)
        {
            // A Grouping of 0, the field's default, selects the master wording and any other value
            // selects the source wording, which is why the Grouping setter calls this method
            // again.
            this.RelationsType =
                this.Grouping == 0 ? Localisation.Relations_of_master_document__ :
                Localisation.Relations_of_source_document__;
            this.ObjectName = Dms.Provider.DocumentInfo.GetMoniker(Collector.RootDocumentOdmaid).GetFileName() +
                this.Collector.RootDocumentOdmaid.GetVersionSuffix();
            return;
        }

        if (this.Collector.RootDatashortcuts is { } rootDsh && rootDsh.Any())
        {
            if (rootDsh.Count == 1)
            {
                this.RelationsType = Localisation.Relations_for_Data_Shortcut_;
                this.ObjectName = rootDsh[0].Name;
                return;
            }
            this.RelationsType = Localisation.Relations_for_;
            this.ObjectName = rootDsh.Count + Localisation._Data_Shortcut_s_;
            return;
        }
        this.RelationsType = Localisation.Relations_for_working_scope;
        this.ObjectName = "";
    }

    /// <summary>
    /// Computed on every read and joined with no separator, so each localised prefix has to carry
    /// its own spacing.
    /// </summary>
    public string Caption { get { return this.RelationsType + this.ObjectName; } }
    public string RelationsType { get; set; }
    public string ObjectName { get; set; }

    public RelayCommand FindShortcutCmd { get; set; }

    public RelayCommand ShowGraphCmd { get; set; }

    public DependencyCollector Collector { get; set; }

    public bool IsPartnerMode { get; set; }

    /// <summary>
    /// Returns the collector's own list, so changes made through either object are seen by both.
    /// </summary>
    public List<RelationViewItem> Items { get { return this.Collector.DependencyMapItems; } }

    /// <summary>
    /// Evaluated lazily, so each enumeration applies the filter state current at that moment.
    /// </summary>
    public IEnumerable<RelationViewItem> FilteredItems => this.Items.Where(this.FilterItem);

    public event EventHandler RequestUpdateFilter;

    private bool filterMasters;

    public bool FilterMasters
    {
        get { return this.filterMasters; }
        set
        {
            if (this.filterMasters == value)
            {
                return;
            }

            this.filterMasters = value;

            this.RequestUpdateFilter?.Invoke(this, null);
        }
    }

    private bool filterDatashortcuts;

    public bool FilterDatashortcuts
    {
        get { return this.filterDatashortcuts; }
        set
        {
            if (this.filterDatashortcuts == value)
            {
                return;
            }

            this.filterDatashortcuts = value;

            this.RequestUpdateFilter?.Invoke(this, null);
        }
    }

    private bool filterProjects;

    public bool FilterProjects
    {
        get { return this.filterProjects; }
        set
        {
            if (this.filterProjects == value)
            {
                return;
            }

            this.filterProjects = value;

            this.RequestUpdateFilter?.Invoke(this, null);
        }
    }

    private bool filterSources;

    public bool FilterSources
    {
        get { return this.filterSources; }
        set
        {
            if (this.filterSources == value)
            {
                return;
            }

            this.filterSources = value;

            this.RequestUpdateFilter?.Invoke(this, null);
        }
    }

    private string _filterText;

    public string FilterText
    {
        get { return this._filterText; }
        set
        {
            if (this._filterText == value)
            {
                return;
            }

            this._filterText = value;

            this.RequestUpdateFilter?.Invoke(this, null);
        }
    }

    private string _findShortcutString;

    public string FindShortcutString
    {
        get { return this._findShortcutString; }
        set
        {
            if (this._findShortcutString == value)
            {
                return;
            }

            this._findShortcutString = value;

            // Refreshes can-execute first and then runs the find right away, so each new non-empty
            // value moves the selection; a null or empty value finds nothing.
            this.FindShortcutCmd.RaiseCanExecuteChanged();
            if ((this.FindShortcutCmd.CanExecute(null)))
            {
                this.FindShortcutCmd.Execute(null);
            }
        }
    }

    private Grouping _grouping;

    public Grouping Grouping
    {
        get { return this._grouping; }
        set
        {
            if (this._grouping == value)
            {
                return;
            }

            // The caption is updated before GroupingChanged fires, so handlers already see the new
            // caption.
            this._grouping = value;
            this.UpdateCaption();
            this.GroupingChanged?.Invoke(this, null);
        }
    }

    public event EventHandler SelectionChanged;
    public event EventHandler MasterViewClosed;
    public event EventHandler GroupingChanged;

    private List<RelationViewItem> _selection;

    public List<RelationViewItem> Selection
    {
        get { return this._selection; }
        set
        {
            // A value with the same elements in the same order is ignored only when both lists are
            // non-null; any assignment to or from null always raises SelectionChanged.
            if (this._selection != null && value != null &&
                this._selection.SequenceEqual(value))
            {
                return;
            }

            this._selection = value;
            this.SelectionChanged?.Invoke(this, null);
        }
    }

    public void FindShortcutCmdExecute(object parameter)
    {
        // Searches all of Items regardless of the filter, using case-sensitive ordinal Contains on
        // the shortcut, master (when present) and source names.
        List<RelationViewItem> foundItems = this.Items
            .Where(ri => ri.DataShortcutName.Contains(this.FindShortcutString) ||
                        (ri.MasterName is { } name && name.Contains(this.FindShortcutString)) ||
                         ri.SourceName.Contains(this.FindShortcutString)).ToList();
        if ((this.Datagrid.SelectedItem != null) && foundItems.Any())
        {
            // The selected item must be a RelationViewItem or the cast throws. If it is not among
            // the matches, IndexOf gives -1, so the index becomes 0. With matches [A,B,C], B
            // selected moves to C, and C selected gives 3, which wraps to A.
            var index = foundItems.IndexOf((RelationViewItem)this.Datagrid.SelectedItem) + 1;
            if(index >= foundItems.Count)
            {
                index = 0;
            }
            this.Datagrid.SelectedItem = foundItems[index];
            this.Datagrid.ScrollIntoView(this.Datagrid.SelectedItem);
        }
        else
        {
            // With nothing selected, the first match is selected; with no matches, the selection
            // is cleared to null.
            this.Datagrid.SelectedItem = foundItems.FirstOrDefault();
        }
    }

    public bool FindShortcutCmdCanExecute(object parameter)
    {
        return !string.IsNullOrEmpty(this.FindShortcutString);
    }

    /// <summary>
    /// An empty text passes every row. Each enabled flag adds a required field: with text "Road"
    /// and Sources plus Projects on, source "Road.dgn" in project "Main" is rejected. A null master
    /// name skips the master check. With no flag on, a row passes if any field contains the text.
    /// </summary>
    public bool FilterItem(object o)
    {
        RelationViewItem item = o as RelationViewItem;
        if (item == null)
        {
            return false;
        }
        if (string.IsNullOrEmpty(this.FilterText))
        {
            return true;
        }
        if (this.FilterMasters && item.MasterName != null && !item.MasterName.Contains(this.FilterText))
        {
            return false;
        }
        if (this.FilterSources && !item.SourceName.Contains(this.FilterText))
        {
            return false;
        }
        if (this.FilterDatashortcuts && !item.DataShortcutName.Contains(this.FilterText))
        {
            return false;
        }
        if (this.FilterProjects && !item.DsProject.Name.Contains(this.FilterText))
        {
            return false;
        }
        if (!this.FilterMasters && !this.FilterSources && !this.FilterDatashortcuts && !this.FilterProjects &&
            (item.MasterName == null || !item.MasterName.Contains(this.FilterText)) &&
            !item.SourceName.Contains(this.FilterText) &&
            !item.DataShortcutName.Contains(this.FilterText) &&
            !item.DsProject.Name.Contains(this.FilterText))
        {
            return false;
        }
        return true;
    }

    private GraphViewWindow GraphViewWindow { get; set; }

    public void ShowGraphCmdExecute(object parameter)
    {
        if ((this.GraphViewWindow == null))
        {
            // Created once and owned by the main window; later calls show the same instance again.
            this.GraphViewWindow = new GraphViewWindow(this) { Owner = Application.Current.MainWindow };
        }
        this.GraphViewWindow.Show();
    }

    public bool ShowGraphCmdCanExecute(object parameter)
    {
        return true;
    }

    public void RaiseMasterViewClosed()
    {
        // Fires only in partner mode with handlers attached, and clears IsPartnerMode first, so
        // repeated calls raise the event once until partner mode is set again.
        if ((this.MasterViewClosed != null) && this.IsPartnerMode)
        {
            this.IsPartnerMode = false;
            this.MasterViewClosed(this, null);
        }
    }
}
