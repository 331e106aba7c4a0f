/*
 * Holds the editor's constructor, report commands, validation summaries, tree selection and the
 * filtered data-shortcut grid. Selecting a tree node runs UpdateDatashortcutList, which refreshes
 * the project's shortcut view models, replaces DatashortcutList and so clears the cached error
 * figures, then rebuilds the grid's collection view with FilterItem as its predicate. Each filter
 * setter cancels the grid's current edit and refreshes that view, so FilterItem runs again for
 * every row. Report commands ask SelectReportDestination for a path, write an Excel file there,
 * and then either push it to the document store or open it locally. Display toggles are saved to
 * Properties.Settings.Default and rebuild the trees and the list.
 */
using CivilDataShortcut;
using DmsApi.Storage;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;
using Bentley.DSProjectEditor.Reports;

namespace Bentley.DSProjectEditor
{
    public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
    {
        #region Public Constructors

        /// <summary>
        /// Runs the command initialisers first, then creates the collections and storage. The
        /// CollectionChanged handler below calls RemoveExplorerNodeCmd, so that command must exist
        /// by the first change to OpenedForExploration.
        /// </summary>
        public ProjectEditorViewModel()
        {
            // Backing fields are set directly, so no change notifications are raised and the rule
            // that only one of ProjectView and ExplorerView is true is not applied here.
            _projectView = true;
            _masterView = false;

            InitProjectCommands();
            InitShortcutCommands();
            InitReportCommands();
            InitRepairCommands();

            // Storage is created over the DMS provider and released only in Dispose(bool).
            _storage = new DocumentStorage(Dms.Provider);

            OpenedProjects = new ObservableCollection<ProjectNodeView>();
            OpenedForExploration = new ObservableCollection<RelTreeNodeViewBase>();
            // Every add or remove in the explorer list re-queries whether the remove command can
            // run, so its enabled state follows what is open.
            OpenedForExploration.CollectionChanged += (s, args) => RemoveExplorerNodeCmd.RaiseCanExecuteChanged();
            // Starts as an empty list, not null, so bindings read an empty selection before
            // anything is picked.
            _selectedDatashorts = new List<DatashortcutViewModel>();
            ExchangeDatashorts = new ObservableCollection<DatashortcutViewModel>();

            // A StringCollection setting can still be null when the user has none saved, so an
            // empty one is stored first. The lambda reads the setting on each call instead of
            // keeping this instance, so a later replacement of the setting is still seen.
            if (Properties.Settings.Default.RecentList == null)
                Properties.Settings.Default.RecentList = new System.Collections.Specialized.StringCollection();
            RecentListViewModel = new RecentListViewModel(
                this,
                () => Properties.Settings.Default.RecentList);
            // Same null guard for the master recent list, which gets its own view model over its
            // own setting.
            if (Properties.Settings.Default.RecentListMasters == null)
                Properties.Settings.Default.RecentListMasters = new System.Collections.Specialized.StringCollection();
            RecentMasterListViewModel = new RecentListViewModel(
                this,
                () => Properties.Settings.Default.RecentListMasters);

        }

        #endregion Public Constructors

        #region Report Commands

        /// <summary>
        /// Reports only the selected project and relies on CanExecute for a non-null project node.
        /// An empty path from SelectReportDestination ends the command with no report; the out
        /// document id is filled only when the destination is a stored document.
        /// </summary>
        public void ProjectContentReportCmdExecute(object parameter)
        {
            string documentId;
            // The suggested report name is the project name followed by a localised suffix.
            string reportPath = SelectReportDestination(SelectedNode.ProjectModel.Project.Name + Localisation.ProjectEditorViewModel_ProjectContentReportCmdExecute__Content_, out documentId);
            if (string.IsNullOrEmpty(reportPath))
                return;

            try
            {
                ProjectContentExcelReport report = new ProjectContentExcelReport
                {
                    Projects = new List<ProjectViewModel> { SelectedNode.ProjectModel }
                };
                report.Generate(reportPath);

                // With a document id the file is a stored document: the server copy is updated
                // from the written file first, then the lock is released, the document is closed
                // as free and opened in its application. Without an id the local file is opened
                // with its associated program through Process.Start.
                if (!string.IsNullOrEmpty(documentId))
                {
                    Dms.Provider.Document.UpdateServerCopy(documentId);
                    Dms.Provider.Document.UnLock(documentId, false);
                    Dms.Provider.Document.Close(documentId, DmsApi.CloseDocumentMode.Free);
                    Dms.Provider.Document.OpenInApplication(documentId, false);
                }
                else
                    System.Diagnostics.Process.Start(reportPath);
            }
            catch (Exception ex)
            {
                // Any exception from generation, the document calls or Process.Start is shown in
                // an error box with its message and is not rethrown.
                MessageWindow.Show(new MvModel
                {
                    UpperText = Localisation.Error_while_report_generation,
                    LowerText = ex.Message,
                    Caption = Localisation.Error,
                    Buttons = MessageBoxButton.OK,
                    Image = MessageBoxImage.Error
                });
            }
        }

        /// <summary>
        /// Enabled only when the selected node is a project node, the same rule as the issues
        /// report.
        /// </summary>
        public bool ProjectContentReportCmdCanExecute(object parameter)
        {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        /// <summary>
        /// Same flow as the single-project report, but it covers every project in OpenedProjects
        /// under a fixed localised name.
        /// </summary>
        public void ProjectsContentReportCmdExecute(object parameter)
        {
            string documentId;
            string reportPath = SelectReportDestination(Localisation.Projects_Content, out documentId);
            if (string.IsNullOrEmpty(reportPath))
                return;

            try
            {
                // Projects is a deferred Select over OpenedProjects, so its contents are read when
                // Generate enumerates it, not when the report is built.
                ProjectContentExcelReport report = new ProjectContentExcelReport
                {
                    Projects = OpenedProjects.Select(p => p.ProjectModel)
                };
                report.Generate(reportPath);

                if (!string.IsNullOrEmpty(documentId))
                {
                    Dms.Provider.Document.UpdateServerCopy(documentId);
                    Dms.Provider.Document.UnLock(documentId, false);
                    Dms.Provider.Document.Close(documentId, DmsApi.CloseDocumentMode.Free);
                    Dms.Provider.Document.OpenInApplication(documentId, false);
                }
                else
                    System.Diagnostics.Process.Start(reportPath);
            }
            catch (Exception ex)
            {
                MessageWindow.Show(new MvModel
                {
                    UpperText = Localisation.Error_while_report_generation,
                    LowerText = ex.Message,
                    Caption = Localisation.Error,
                    Buttons = MessageBoxButton.OK,
                    Image = MessageBoxImage.Error
                });
            }
        }

        /// <summary>
        /// Disabled when no project is open.
        /// </summary>
        public bool ProjectsContentReportCmdCanExecute(object parameter)
        {
            return OpenedProjects != null && OpenedProjects.Any();
        }

        /// <summary>
        /// Writes the issues of the selected project only; destination handling and error display
        /// match the content reports.
        /// </summary>
        public void IssuesReportCmdExecute(object parameter)
        {
            string documentId;
            string reportPath = SelectReportDestination(SelectedNode.ProjectModel.Project.Name + Localisation._Issues_, out documentId);
            if (string.IsNullOrEmpty(reportPath))
                return;

            try
            {
                IssuesExcelReport report = new IssuesExcelReport
                {
                    Project = SelectedNode.ProjectModel
                };
                report.Generate(reportPath);

                if (!string.IsNullOrEmpty(documentId))
                {
                    Dms.Provider.Document.UpdateServerCopy(documentId);
                    Dms.Provider.Document.UnLock(documentId, false);
                    Dms.Provider.Document.Close(documentId, DmsApi.CloseDocumentMode.Free);
                    Dms.Provider.Document.OpenInApplication(documentId, false);
                }
                else
                    System.Diagnostics.Process.Start(reportPath);
            }
            catch (Exception ex)
            {
                MessageWindow.Show(new MvModel
                {
                    UpperText = Localisation.Error_while_report_generation,
                    LowerText = ex.Message,
                    Caption = Localisation.Error,
                    Buttons = MessageBoxButton.OK,
                    Image = MessageBoxImage.Error
                });
            }
        }

        public bool IssuesReportCmdCanExecute(object parameter)
        {
            return SelectedNode != null && SelectedNode.IsProjectNode;
        }

        #endregion Report Commands

        #region Public Properties

        public RecentListViewModel RecentListViewModel { get; set; }

        public RecentListViewModel RecentMasterListViewModel { get; set; }

        /// <summary>
        /// No equality check: each assignment notifies and makes FindShortcutCmd re-query
        /// CanExecute, so the command follows the text.
        /// </summary>
        public string FindShortcutString
        {
            get { return _findShortcutString; }
            set
            {
                _findShortcutString = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FindShortcutString));
                FindShortcutCmd.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Setting the list clears the three cached results so their getters recompute on the next
        /// read, then notifies every property that derives from the list, HasErrors included.
        /// </summary>
        public List<DatashortcutViewModel> DatashortcutList
        {
            get { return _datashortcutList; }
            set
            {
                _datashortcutList = value;
                _withErrorsCount = null;
                _errorsList = null;
                _issuesCount = null;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DatashortcutList));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WithErrorsCount));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IssuesCount));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasErrors));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ErrorsList));
            }
        }

        /// <summary>
        /// Built once per list and cached. It holds all project-level errors of the selected node
        /// plus only the shortcut errors above Information. Example: project with 2 errors,
        /// shortcut A with one Warning and one Information, shortcut B with null Errors gives 3
        /// entries.
        /// </summary>
        public List<ValidationError> ErrorsList
        {
            get
            {
                // While DatashortcutList is null the getter returns null and caches nothing, so
                // the next read tries again.
                if (_errorsList == null && DatashortcutList != null)
                {
                    _errorsList = new List<ValidationError>();

                    if (SelectedNode != null)
                        _errorsList.AddRange(SelectedNode.ProjectModel.Errors);

                    foreach (DatashortcutViewModel ds in DatashortcutList)
                    {
                        if (ds.Errors != null)
                            _errorsList.AddRange(ds.Errors.Where(e => e.ErrorSeverity > ErrorSeverity.Information));
                    }
                }
                return _errorsList;
            }
        }

        /// <summary>
        /// Adds the project's error count to the number of shortcuts whose HasErrors is true.
        /// Example: 2 project errors and 3 shortcuts of which 1 has errors gives 3. Once read it
        /// has a value, starting from 0.
        /// </summary>
        public int? WithErrorsCount
        {
            get
            {
                if (!_withErrorsCount.HasValue)
                {
                    _withErrorsCount = 0;
                    if (SelectedNode != null)
                        _withErrorsCount += SelectedNode.ProjectModel.Errors.Count;

                    if (DatashortcutList != null)
                        _withErrorsCount += DatashortcutList.Count(d => d.HasErrors);
                }

                return _withErrorsCount;
            }
        }

        /// <summary>
        /// Sums errors above Information over shortcuts with non-null Errors and leaves out
        /// project-level errors. Example: A with 2 warnings and 1 information, B with 1 error gives
        /// 3. While the list is null it stays null and is recomputed on each read.
        /// </summary>
        public int? IssuesCount
        {
            get
            {
                if (!_issuesCount.HasValue)
                {
                    if (DatashortcutList != null)
                        _issuesCount = DatashortcutList.Where(d => d.Errors != null).Sum(d => (d.Errors.Count(e => e.ErrorSeverity > ErrorSeverity.Information)));
                }
                return _issuesCount;
            }
        }

        /// <summary>
        /// Clears the cached figures without replacing the list, so they are recomputed from the
        /// current errors on the next read. Unlike the DatashortcutList setter, it does not notify
        /// DatashortcutList.
        /// </summary>
        internal void ResetValidationResults()
        {
            _withErrorsCount = null;
            _issuesCount = null;
            _errorsList = null;

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WithErrorsCount));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IssuesCount));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasErrors));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ErrorsList));
        }

        /// <summary>
        /// Uses a lifted comparison on int?, so a null count counts as no errors; after a read the
        /// count is never null.
        /// </summary>
        public bool HasErrors
        {
            get { return WithErrorsCount > 0; }
        }

        public List<DatashortcutViewModel> SelectedDatashorts
        {
            get { return _selectedDatashorts; }
            set
            {
                _selectedDatashorts = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedDatashorts));
            }
        }

        public ObservableCollection<DatashortcutViewModel> ExchangeDatashorts { get; set; }

        /// <summary>
        /// True only in project view with at least one exchange shortcut. A notification for it is
        /// raised when ProjectView changes, not when ExchangeDatashorts changes.
        /// </summary>
        public bool HaveExchangeDatashorts
        {
            get { return ProjectView && ExchangeDatashorts.Any(); }
        }

        public bool DeleteExchangeDatashorts { get; set; }

        /// <summary>
        /// Assigning the same node again returns early and skips the list rebuild. A new node is
        /// marked selected, but the old node's IsSelected is not cleared here. The list is rebuilt
        /// before SelectedNode is notified.
        /// </summary>
        public TreeNodeView SelectedNode
        {
            get { return _selectedNode; }
            set
            {
                if (_selectedNode == value) return;
                _selectedNode = value;
                if (_selectedNode != null)
                {
                    _selectedNode.IsSelected = true;
                }
                UpdateDatashortcutList();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedNode));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveEditorToolBar));
            }
        }

        /// <summary>
        /// Only tracks the explorer selection; unlike SelectedNode it marks no node selected and
        /// rebuilds no list.
        /// </summary>
        public RelTreeNodeViewBase SelectedExplorerNode
        {
            get { return _selectedExplorerNode; }
            set
            {
                if (_selectedExplorerNode == value) return;
                _selectedExplorerNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedExplorerNode));
            }
        }

        /// <summary>
        /// Отображает ли сейчас вьюха полоску с кнопками DataShortcut
        /// </summary>
        public bool HaveEditorToolBar
        {
            // The toolbar shows only in project view with a node selected, so both ProjectView and
            // SelectedNode notify it.
            get { return SelectedNode != null && ProjectView; }
        }

        public ObservableCollection<ProjectNodeView> OpenedProjects { get; set; }

        public ObservableCollection<RelTreeNodeViewBase> OpenedForExploration { get; set; }

        /// <summary>
        /// The view the grid binds to; it is replaced on each list rebuild.
        /// </summary>
        public ICollectionView DataShortcutCollectionView
        {
            get { return _dataGridCollection; }
            set
            {
                _dataGridCollection = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DataShortcutCollectionView));
            }
        }



        /// <summary>
        /// Обновить коллекцию DataShortcutList
        /// </summary>
        private void UpdateDatashortcutList(bool reValidate = false, bool reCreate = false)
        {
            // The project model takes reCreate before reValidate, the reverse of this method's
            // parameter order. With no selection the list becomes empty rather than null, so the
            // error getters compute empty results.
            if (SelectedNode != null)
            {
                SelectedNode.ProjectModel.UpdateDataShortcutViewModels(reCreate, reValidate);
                DatashortcutList = SelectedNode.DataShortcuts;
            }
            else
                DatashortcutList = new List<DatashortcutViewModel>();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DatashortcutList));

            // GetDefaultView returns the view tied to this list instance, so the filter is set
            // again after every rebuild; assigning Filter makes the view apply it to all rows.
            DataShortcutCollectionView = CollectionViewSource.GetDefaultView(DatashortcutList);
            DataShortcutCollectionView.Filter = new Predicate<object>(FilterItem);
        }

        /// <summary>
        /// Обновить модели представления для заданного набора Моделей, если они отображены
        /// </summary>
        /// <param name="affectedShortcuts"></param>
        public void UpdateAffectedModels(IEnumerable<DataShortcut> affectedShortcuts)
        {
            // Returns at once with no selection. A view model of the selected project is updated
            // when any item of its shortcut's project is in the affected set, not only when its
            // own shortcut is.
            if (SelectedNode == null) return; // Update only displayed list

            foreach (DatashortcutViewModel vm in SelectedNode.ProjectModel.DataShortcutViewModels.Where(dsvm => dsvm.DataShortcut.Project.Items.Any(f => affectedShortcuts.Contains(f))))
                vm.UpdateModel(true);
        }

        /// <summary>
        /// Преобразовать переданный набор моделей в модели представления
        /// </summary>
        /// <param name="shortcuts"></param>
        /// <returns></returns>
        public IEnumerable<DatashortcutViewModel> GetViewModels(IEnumerable<DataShortcut> shortcuts)
        {
            // Maps each shortcut to a view model that already exists, matching first the open
            // project and then the shortcut by equality. Shortcuts whose project is not open, or
            // with no view model, are skipped, so the result can be shorter than the input. It
            // keeps input order and creates nothing.
            List<DatashortcutViewModel> result = new List<DatashortcutViewModel>();
            foreach (DataShortcut ds in shortcuts)
            {
                ProjectNodeView prj = OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == ds.Project);
                if (prj != null)
                {
                    DatashortcutViewModel vm = prj.ProjectModel.DataShortcutViewModels.FirstOrDefault(dsvm => dsvm.DataShortcut == ds);
                    if (vm != null)
                        result.Add(vm);
                }
            }
            return result;
        }

        /// <summary>
        /// Setting true first sets ExplorerView to false through its setter. Setting false leaves
        /// the other view alone, so both can be false. No loop occurs because ExplorerView only
        /// touches ProjectView when given true.
        /// </summary>
        public bool ProjectView
        {
            get { return _projectView; }
            set
            {
                if (value) ExplorerView = false;
                _projectView = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectView));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveEditorToolBar));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveExchangeDatashorts));
            }
        }

        public bool ExplorerView
        {
            get { return _masterView; }
            set
            {
                if (value) ProjectView = false;
                _masterView = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ExplorerView));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveEditorToolBar));
            }
        }

        /// <summary>
        /// Raised last, after the new value has been saved.
        /// </summary>
        public event System.EventHandler HideUsageByVersionsEventChanged;
        /// <summary>
        /// Read from settings once, when the view model is constructed.
        /// </summary>
        bool _hideUsageByVersions = Properties.Settings.Default.HideUsageByVersions;
        /// <summary>
        /// Order matters: project references and visibility are reset, explorer children rebuilt,
        /// then selections that became hidden are dropped. After that the list is rebuilt with
        /// revalidation and recreation, the setting saved and the event raised.
        /// </summary>
        public bool HideUsageByVersions
        {
            get { return _hideUsageByVersions; }
            set
            {
                if (_hideUsageByVersions == value) return;
                _hideUsageByVersions = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HideUsageByVersions));

                foreach (ProjectNodeView pnv in OpenedProjects)
                {
                    pnv.ProjectModel.ResetReferencesToProject();
                    pnv.RaiseVisibleChanged();
                }

                foreach (RelTreeNodeViewBase explorerNode in OpenedForExploration)
                {
                    explorerNode.ResetChildren();
                    explorerNode.RaiseVisibleChanged();
                }
                // IsSelected is cleared before the reference is dropped, because the SelectedNode
                // setter marks only new nodes. Setting null also runs an empty list rebuild before
                // the full rebuild below.
                if (SelectedNode != null && !SelectedNode.IsVisible)
                {
                    SelectedNode.IsSelected = false;
                    SelectedNode = null;
                }

                if (SelectedExplorerNode != null && !SelectedExplorerNode.IsVisible)
                {
                    SelectedExplorerNode.IsSelected = false;
                    SelectedExplorerNode = null;
                }

                UpdateDatashortcutList(true, true);

                Properties.Settings.Default.HideUsageByVersions = _hideUsageByVersions;
                Properties.Settings.Default.Save();

                if (HideUsageByVersionsEventChanged != null)
                    HideUsageByVersionsEventChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Held only in memory: the setter neither saves the setting nor raises a notification.
        /// </summary>
        bool _validateOnOpen = Properties.Settings.Default.ValidateOnOpen;
        public bool ValidateOnOpen
        {
            get { return _validateOnOpen; }
            set
            {
                _validateOnOpen = value;
            }
        }

        /// <summary>
        /// Same as ValidateOnOpen: read once from settings, with a setter that saves nothing and
        /// notifies nothing.
        /// </summary>
        bool _showCopyAsCutWarning = Properties.Settings.Default.ShowCopyAsCutWarning;
        public bool ShowCopyAsCutWarning
        {
            get { return _showCopyAsCutWarning; }
            set
            {
                _showCopyAsCutWarning = value;
            }
        }

        /// <summary>
        /// Saves the setting, resets every open project's children so the trees rebuild with or
        /// without folders, then recreates and revalidates the shortcut list.
        /// </summary>
        bool _showFolders = Properties.Settings.Default.ShowFolders;
        public bool ShowFolders
        {
            get { return _showFolders; }
            set
            {
                if (_showFolders == value) return;
                _showFolders = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowFolders));
                Properties.Settings.Default.ShowFolders = _showFolders;
                Properties.Settings.Default.Save();
                foreach (ProjectNodeView pnv in OpenedProjects)
                {
                    pnv.ResetChildren();
                }
                UpdateDatashortcutList(true, true);
            }
        }

        /// <summary>
        /// Turning filters off makes FilterItem accept every row while the filter values are kept.
        /// The grid's edit is cancelled first because WPF collection views refuse Refresh during an
        /// edit transaction.
        /// </summary>
        bool _showFilters = Properties.Settings.Default.ShowFilters;
        public bool ShowFilters
        {
            get { return _showFilters; }
            set
            {
                if (_showFilters == value) return;
                _showFilters = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowFilters));
                Properties.Settings.Default.ShowFilters = _showFilters;
                Properties.Settings.Default.Save();

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        /// <summary>
        /// Each filter setter ignores an unchanged value, then cancels the grid edit and refreshes
        /// the view so FilterItem runs again on each row.
        /// </summary>
        public string FilterName
        {
            get { return _filterName; }
            set
            {
                if (_filterName == value) return;
                _filterName = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterName));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        public string FilterType
        {
            get { return _filterType; }
            set
            {
                if (_filterType == value) return;
                _filterType = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterType));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        /// <summary>
        /// Tri-state filter. Text matching True or False, ignoring case, sets that state only if it
        /// differs from the current one; any other text, or the current state again, clears it.
        /// Example: state true, then "true" gives null.
        /// </summary>
        public string FilterAssociatedText
        {
            get { return _filterAssociated.ToString(); }
            set
            {

                if (string.Compare(value, true.ToString(), true) == 0 && _filterAssociated != true)
                {
                    _filterAssociated = true;
                }
                else if (string.Compare(value, false.ToString(), true) == 0 && _filterAssociated != false)
                {
                    _filterAssociated = false;
                }
                else
                    _filterAssociated = null;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterAssociatedText));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        public string FilterSrc
        {
            get { return _filterSrc; }
            set
            {
                if (_filterSrc == value) return;
                _filterSrc = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterSrc));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        public string FilterSrcName
        {
            get { return _filterSrcName; }
            set
            {
                if (_filterSrcName == value) return;
                _filterSrcName = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterSrcName));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        public string FilterUsage
        {
            get { return _filterUsage; }
            set
            {
                if (_filterUsage == value) return;
                _filterUsage = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterUsage));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        public string FilterUseToMatch
        {
            get { return _filterUseToMatch; }
            set
            {
                if (_filterUseToMatch == value) return;
                _filterUseToMatch = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FilterUseToMatch));

                Datagrid.CancelEdit();
                DataShortcutCollectionView.Refresh();
            }
        }

        /// <summary>
        /// Every active filter must match. Text filters are case-insensitive substring checks under
        /// the current culture, while the use-to-match filter needs an exact name match. Objects
        /// that are not shortcut view models are always hidden.
        /// </summary>
        public bool FilterItem(object o)
        {
            DatashortcutViewModel vm = o as DatashortcutViewModel;
            if (vm == null)
                return false;

            if (!ShowFilters) return true;

            if (!string.IsNullOrEmpty(FilterName))
            {
                if (-1 == vm.Name.IndexOf(FilterName, StringComparison.CurrentCultureIgnoreCase))
                    return false;
            }
            if (!string.IsNullOrEmpty(FilterType))
            {
                if (-1 == DatashortcutTypeToStringConverter.Convert(vm.Type).IndexOf(FilterType, StringComparison.CurrentCultureIgnoreCase))
                    return false;
            }
            // Is bool succeeds only when the nullable has a value, so a cleared associated filter
            // is skipped.
            if (_filterAssociated is bool)
            {
                if (vm.SourceAssociated != _filterAssociated)
                    return false;
            }
            if (!string.IsNullOrEmpty(FilterSrc))
            {
                if (-1 == vm.SourceMoniker.IndexOf(FilterSrc, StringComparison.CurrentCultureIgnoreCase))
                    return false;
            }
            if (!string.IsNullOrEmpty(FilterSrcName))
            {
                if (-1 == vm.Filename.IndexOf(FilterSrcName, StringComparison.CurrentCultureIgnoreCase))
                    return false;
            }
            if (!string.IsNullOrEmpty(FilterUseToMatch))
            {
                if (!vm.DsUseToMatch.Name.Equals(FilterUseToMatch, StringComparison.CurrentCultureIgnoreCase))
                    return false;
            }
            // The usage check returns directly, so it must stay last or later checks would be
            // skipped. Text longer than one character matches any usage moniker that contains it,
            // skipping null monikers. A single "0" keeps only rows with no usages; any other
            // single character hides every row.
            if (!string.IsNullOrEmpty(FilterUsage))
            {
                if (FilterUsage.Length > 1)
                    return vm.UsageModels.Any(uvm => uvm.Moniker != null && uvm.Moniker.IndexOf(FilterUsage, StringComparison.CurrentCultureIgnoreCase) > -1);
                else
                    return FilterUsage == "0" && vm.UsageModels.Count() == 0;
            }

            return true;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// A get-only collection created empty at field initialisation; nothing in this part adds
        /// to it.
        /// </summary>
        public ObservableCollection<MenuItem> FilterByMenuItems
        {
            get { return _filterByMenuItems; }
        }

        /// <summary>
        /// Standard dispose pattern; SuppressFinalize stops a finalizer from running after an
        /// explicit Dispose.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Managed storage is released only on an explicit Dispose, not from a finalizer path.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
                _storage.Dispose();
        }

        #endregion

        #region Private Fields

        private ObservableCollection<MenuItem> _filterByMenuItems = new ObservableCollection<MenuItem>();
        #endregion
    }
}
