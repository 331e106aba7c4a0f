/*
 * Presents a project's issues as a filtered, sorted list bound to a WPF DataGrid, with commands to
 * reload and to create issues. Setting Project, or a sign-in change, runs DoLoading, which
 * rebuilds the issue-class list and then either reselects the previous class by name or calls
 * ReloadIssues. ReloadIssues fetches the selected class's issues on a background task and sends
 * collection changes and notifications back to the application dispatcher. IsLoading is the shared
 * state: it blocks overlapping loads, drives the spinner and gates both commands. Each filter flag
 * and text filter calls RefreshFilter, which reruns FilterItem over the collection view.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media.Animation;
using IssuesPresentation.Controls;
using IssuesPresentation.FormRender;
using IssuesPresentation.Utils;
using IssuesProvider;
using ProjectWise.Integrations.Common.Utils;
using IssuesProvider.IrsModel;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Threading;

#pragma warning disable 1591

namespace IssuesPresentation
{
    public class IssuesListViewModel : PropertyObservable
    {
        private IrsProject _project;
        private IrsFormBuilder _formBuilder;
        private bool _showFilters;
        private bool _showClosedIssues;
        private bool _showOpenedIssues;
        private bool _showAllIssues;
        private bool _showMyIssues;
        private string _idFilter;
        private string _subjectFilter;
        private string _modelFilter;
        private string _statusFilter;
        private string _assignedToFilter;
        private string _createdByFilter;
        private string _createdOnFilter;
        private string _priorityFilter;
        private Application _app;
        private ICollectionView _dataGridCollection;
        private bool _isloading;
        private IssueClassViewModel _selectedClass;
        private bool _showDetails;
        private IssueViewModel _selectedIssue;

        /// <summary>
        /// Must be assigned before any text filter changes or a reload finishes, because
        /// ShrinkAutoColumn, RefreshFilter and ReloadIssues all dereference it.
        /// </summary>
        internal DataGrid IssuesDataGrid { get; set; }
        /// <summary>
        /// Must be assigned before IsLoading first changes, because the IsLoading setter starts and
        /// stops its spinner.
        /// </summary>
        internal CircularProgress CircularProgressCtrl { get; set; }
        public ImageProvider ImageProvider { get; set; }
        public ISelectFileProvider SelectFileProvider { get; set; }
        internal string CurrentUserFullName { get; set; }
        /// <summary>
        /// Shown until something assigns IssuesWorkflowDescription.
        /// </summary>
        private string _issuesWorkflowDescription = LocalizedStrings.NoProjectLoaded;

        public IrsFormBuilder FormBuilder {
            get { return _formBuilder; }
        }

        public IrsProject Project {
            get { return _project; }
            set {
                // The first class is stored straight into the field, so no reload starts here.
                // DoLoading then treats it as the old class and picks the matching new view model
                // by ClassName. A null project skips this step, and DoLoading only clears
                // CurrentUserFullName.
                if (_project == value)
                    return;
                _project = value;

                if (null != _project) {
                    var initialClass = _project.GetIssueClasses().FirstOrDefault();
                    if (null != initialClass)
                        _selectedClass = new IssueClassViewModel(initialClass);
                }

                DoLoading();

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IssueClases));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedClass));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Project));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectNotLoaded));
            }
        }

        public bool ProjectNotLoaded {
            // True when there is no project or the last load failed, but never while a load runs.
            // For example, with a project set, FailedToLoad true and IsLoading false, the result
            // is true; during the reload it is false.
            get { return (null == _project || FailedToLoad) && !IsLoading; }
        }

        public bool FailedToLoad { get; set; }

        public ObservableCommand ReloadCmd { get; set; }
        public ObservableCommand CreateIssueCmd { get; set; }


        public void ReloadCmdExecute(object parameter)
        {
            // Ignored while a load is running or when there is no project. After the three
            // requests on the project, DoLoading rebuilds the class list from it.
            if (IsLoading || null == _project)
                return;

            _project.RequestFormDefinitions(false);
            _project.RequestWorkflows(false);
            _project.RequestIssues(false);
            DoLoading();
        }

        public bool ReloadCmdCanExecute(object parameter)
        {
            return !IsLoading;
        }


        public bool ShowFilters {
            get { return _showFilters; }
            set {
                if (_showFilters == value)
                    return;
                // The filter fields start as null, so setting them to "" the first time still
                // passes each setter's equality check. Each of those setters shrinks its column
                // and refreshes the view. The final RefreshFilter makes the view reflect the new
                // ShowFilters value even when every filter was already empty and its setter
                // returned early.
                _showFilters = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowFilters));

                IdFilter = "";
                SubjectFilter = "";
                ModelFilter = "";
                StatusFilter = "";
                CreatedByFilter = "";
                CreatedOnFilter = "";
                PriorityFilter = "";
                AssignedToFilter = "";
                RefreshFilter();
            }
        }

        /// <summary>
        /// Restricts the view to issues whose Closed is exactly true; see FilterItem.
        /// </summary>
        public bool ShowClosedIssues {
            get { return _showClosedIssues; }
            set {
                if (_showClosedIssues == value)
                    return;
                _showClosedIssues = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowClosedIssues));
                RefreshFilter();
            }
        }

        public bool ShowOpenedIssues {
            get { return _showOpenedIssues; }
            set {
                if (_showOpenedIssues == value)
                    return;
                _showOpenedIssues = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowOpenedIssues));
                RefreshFilter();
            }
        }

        /// <summary>
        /// FilterItem does not read this flag. Every issue passes the status checks only when the
        /// closed, opened and my-open flags are all false.
        /// </summary>
        public bool ShowAllIssues {
            get { return _showAllIssues; }
            set {
                if (_showAllIssues == value)
                    return;
                _showAllIssues = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowAllIssues));
                RefreshFilter();
            }
        }

        public bool ShowMyOpenIssues {
            get { return _showMyIssues; }
            set {
                if (_showMyIssues == value)
                    return;
                _showMyIssues = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowMyOpenIssues));
                RefreshFilter();
            }
        }

        /// <summary>
        /// Each text filter shrinks its own column by index, so the grid's columns must be ordered
        /// Id 0, Subject 1, Model 2, Status 3, AssignedTo 4, CreatedBy 5, CreatedOn 6, Priority 7.
        /// </summary>
        public string IdFilter {
            get { return _idFilter; }
            set {
                if (_idFilter == value)
                    return;
                _idFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IdFilter));

                ShrinkAutoColumn(0);

                RefreshFilter();
            }
        }

        public string SubjectFilter {
            get { return _subjectFilter; }
            set {
                if (_subjectFilter == value)
                    return;
                _subjectFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SubjectFilter));

                ShrinkAutoColumn(1);

                RefreshFilter();
            }
        }

        public string ModelFilter {
            get { return _modelFilter; }
            set {
                if (_modelFilter == value)
                    return;
                _modelFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ModelFilter));

                ShrinkAutoColumn(2);

                RefreshFilter();
            }
        }

        public string StatusFilter {
            get { return _statusFilter; }
            set {
                if (_statusFilter == value)
                    return;
                _statusFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => StatusFilter));

                ShrinkAutoColumn(3);

                RefreshFilter();
            }
        }

        public string AssignedToFilter {
            get { return _assignedToFilter; }
            set {
                if (_assignedToFilter == value)
                    return;
                _assignedToFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssignedToFilter));

                ShrinkAutoColumn(4);

                RefreshFilter();
            }
        }

        public string CreatedByFilter {
            get { return _createdByFilter; }
            set {
                if (_createdByFilter == value)
                    return;
                _createdByFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CreatedByFilter));

                ShrinkAutoColumn(5);

                RefreshFilter();
            }
        }

        public string CreatedOnFilter {
            get { return _createdOnFilter; }
            set {
                if (_createdOnFilter == value)
                    return;
                _createdOnFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CreatedOnFilter));

                ShrinkAutoColumn(6);

                RefreshFilter();
            }
        }

        public string PriorityFilter {
            get { return _priorityFilter; }
            set {
                if (_priorityFilter == value)
                    return;
                _priorityFilter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => PriorityFilter));

                ShrinkAutoColumn(7);

                RefreshFilter();
            }
        }

        /// <summary>
        /// For an auto-sized column, the column is first pinned to its current rendered width and
        /// then set back to Auto, carrying that width plus one. For example, an actual width of 120
        /// becomes a fixed 120 and then Auto with value 121. Columns with explicit widths are left
        /// alone.
        /// </summary>
        void ShrinkAutoColumn(int index)
        {
            if (IssuesDataGrid.Columns[index].Width.IsAuto) {
                IssuesDataGrid.Columns[index].Width = IssuesDataGrid.Columns[index].ActualWidth;
                IssuesDataGrid.Columns[index].Width = new DataGridLength(IssuesDataGrid.Columns[index].Width.DisplayValue + 1, DataGridLengthUnitType.Auto);
            }
        }

        /// <summary>
        /// Does nothing until ReloadIssues has created the view. Refresh reruns FilterItem and the
        /// sort on every item, and auto columns are then re-measured the same way as in
        /// ShrinkAutoColumn, but only when at least one item remains visible.
        /// </summary>
        public void RefreshFilter()
        {
            if (null == _dataGridCollection)
                return;

            _dataGridCollection.Refresh();
            foreach (var col in IssuesDataGrid.Columns) {
                if (!_dataGridCollection.IsEmpty && col.Width.IsAuto) {
                    col.Width = new DataGridLength(col.Width.DisplayValue + 1, DataGridLengthUnitType.Auto);
                }
            }
        }


        /// <summary>
        /// Lazily caches the running Application, or creates one when Application.Current is null.
        /// All dispatcher marshalling in this class goes through this instance's Dispatcher.
        /// </summary>
        internal Application CurrentApp {
            get {
                if (null == _app)
                    _app = Application.Current == null ? new Application() : Application.Current;
                return _app;
            }
        }

        public IssuesListViewModel()
        {
            // Dispatcher.Invoke runs synchronously, so the collections and commands exist before
            // the constructor continues. The later setters and the load methods depend on them.
            CurrentApp.Dispatcher.Invoke(() =>
            {
                IssueClases = new ObservableCollection<IssueClassViewModel>();
                Issues = new ObservableCollection<IssueViewModel>();
                ReloadCmd = new ObservableCommand(ReloadCmdCanExecute, ReloadCmdExecute, this, CommandIds.Reload);
                CreateIssueCmd = new ObservableCommand(CreateIssueCmdCanExecute, CreateIssueCmdExecute, this, CommandIds.CreateIssue);
            });
            // The ShowAllIssues setter calls RefreshFilter, which returns at once here because no
            // collection view exists yet.
            ShowAllIssues = true;
            PropertiesSelected = true;

            // Add the event handler for handling signin status changes.
            IrsClient.SessionProvider.SignInStatusChanged += SessionProvider_SignInStatusChanged;
            
            SelectFileProvider = new DefaultSelectFileProvider();
        }

        /// <summary>
        /// A project whose load failed is replaced by a fresh IrsProject with the same ID. It is
        /// assigned to the field, bypassing the Project setter, and then DoLoading reloads it.
        /// Without a project nothing happens.
        /// </summary>
        private void SessionProvider_SignInStatusChanged(object sender, SignInStatusChangedEventArgs e)
        {
            if (null != _project) {
                // if the _project never got loaded - try to reload it
                if (_project.FailedToLoad)
                    _project = new IrsProject(_project.ID);
                DoLoading();
            }


        }

        public ObservableCollection<IssueClassViewModel> IssueClases { get; private set; }

        private void DoLoading()
        {
            if (null == _project)
                CurrentUserFullName = null;
            else {
                // Returns early while another load runs. This same flag is what makes ReloadIssues
                // refuse to start, so it is cleared below before the class is reselected.
                if (IsLoading)
                    return;

                CurrentUserFullName = IrsClient.SessionProvider.CurrentUserDisplay;

                IsLoading = true;

                // Captured before the list is cleared so the same class can be found again by
                // ClassName among the rebuilt view models.
                var oldClass = SelectedClass;
                CurrentApp.Dispatcher.Invoke(() =>
                {
                    IssueClases.Clear();
                });
                foreach (var icvm in _project.GetIssueClasses().Select(ic => new IssueClassViewModel(ic)))
                {
                    IssueClases.Add(icvm);
                }

                // IsLoading is cleared here, before SelectedClass is set. Otherwise the
                // SelectedClass setter would call ReloadIssues, which would return early while
                // still loading, and no issues would be fetched.
                CurrentApp.Dispatcher.Invoke(() =>
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IssueClases));
                    IsLoading = false;
                });
                // If no class with the old ClassName exists, SelectedClass becomes null and
                // ReloadIssues loads nothing. With no previous class, issues are reloaded directly
                // for whatever SelectedClass currently is.
                if (null != oldClass)
                    SelectedClass = IssueClases.FirstOrDefault(icvm => icvm.ClassName == oldClass.ClassName);
                else
                    ReloadIssues();
            }
        }
        private void ReloadIssues()
        {
            if (null == _project)
                CurrentUserFullName = null;
            else {
                if (IsLoading)
                    return;

                // Set before the task starts so that repeated reload or class changes return early
                // until the final dispatcher block clears it.
                IsLoading = true;
                CurrentApp.Dispatcher.Invoke(() =>
                {
                    Issues.Clear();
                });
                // The list was just cleared, so the counts drop to zero while loading.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OpenedIssues));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ClosedIssues));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MyIssues));
                Task.Factory.StartNew(() =>
                {
                    try {
                        if (null != SelectedClass) {
                            // The Select projection is deferred, so the IssueViewModel instances
                            // are actually created when the loop below enumerates it on the
                            // dispatcher thread.
                            var issueModels = _project.AllIssues(SelectedClass.Object).Select(issue => new IssueViewModel(issue, this));
                            _formBuilder = new IrsFormBuilder(_project);

                            // Any exception thrown inside this Invoke propagates back to the task
                            // and lands in the catch below, setting FailedToLoad.
                            CurrentApp.Dispatcher.Invoke(() =>
                            {
                                Issues.Clear();
                                foreach (var issueVm in issueModels)
                                    Issues.Add(issueVm);

                                _dataGridCollection = CollectionViewSource.GetDefaultView(Issues);
                                // Newest issues come first. FilterItem is attached as the view's
                                // filter, so every later RefreshFilter reapplies the current flags
                                // and text filters.
                                _dataGridCollection.SortDescriptions.Add(new SortDescription("DateCreated", ListSortDirection.Descending));
                                _dataGridCollection.Filter = FilterItem;
                                IssuesDataGrid.ItemsSource = _dataGridCollection;
                            });
                        }
                        // FailedToLoad is set without a notification of its own; the final
                        // dispatcher block raises it together with the counts.
                        FailedToLoad = false;
                    } catch {
                        CurrentApp.Dispatcher.Invoke(() =>
                        {
                            IrsClient.MsgProvider.LogMessage("Issues are not loaded for category " + SelectedClass.DisplayName, LogSeverity.Error, false);
                        });
                        FailedToLoad = true;
                    }

                    // Runs after both success and failure, so IsLoading is always cleared and the
                    // commands re-evaluate once the task ends.
                    CurrentApp.Dispatcher.Invoke(() =>
                    {
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OpenedIssues));
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ClosedIssues));
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MyIssues));
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FailedToLoad));

                        IsLoading = false;
                        ReloadCmd.RaiseCanExecuteChanged();
                        CreateIssueCmd.RaiseCanExecuteChanged();
                    });
                });
            }
        }

        /// <summary>
        /// The status flags are applied first, whether or not filters are shown. The text filters
        /// apply only while ShowFilters is true; each is a case-insensitive substring match under
        /// the current culture, and a null field fails any non-empty filter. For example,
        /// SubjectFilter "pump" keeps "Main Pump Leak" but drops an issue with a null subject.
        /// </summary>
        public bool FilterItem(object o)
        {
            var i = o as IssueViewModel;
            if (null == i)
                return false;

            // Closed is compared with true, so an issue whose Closed is null is hidden by this
            // flag but kept by ShowOpenedIssues.
            if (ShowClosedIssues && i.Closed != true)
                return false;

            if (ShowOpenedIssues && i.Closed == true)
                return false;

            // AssignedTo must equal CurrentUserFullName exactly, which DoLoading sets from the
            // session's current user display.
            if (ShowMyOpenIssues && (i.Closed == true || i.AssignedTo != CurrentUserFullName))
                return false;

            if (!ShowFilters)
                return true;


            if (!string.IsNullOrEmpty(ModelFilter) && (null == i.Model || -1 == i.Model.IndexOf(ModelFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            if (!string.IsNullOrEmpty(SubjectFilter) && (null == i.Subject || -1 == i.Subject.IndexOf(SubjectFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            if (!string.IsNullOrEmpty(IdFilter) && (null == i.ID || -1 == i.ID.IndexOf(IdFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            // Status is matched against the converter's text for Closed, not against the raw
            // value.
            if (!string.IsNullOrEmpty(StatusFilter) && -1 == ClosedBoolToOpenClosedConverter.Convert(i.Closed).IndexOf(StatusFilter, StringComparison.CurrentCultureIgnoreCase))
                return false;

            if (!string.IsNullOrEmpty(CreatedByFilter) && (null == i.CreatedBy || -1 == i.CreatedBy.IndexOf(CreatedByFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            // The date is matched against its short-date string in the current culture, so the
            // typed text must follow the local date format.
            if (!string.IsNullOrEmpty(CreatedOnFilter) && -1 == (i.DateCreated.ToShortDateString().IndexOf(CreatedOnFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            if (!string.IsNullOrEmpty(PriorityFilter) && (null == i.Priority || -1 == i.Priority.IndexOf(PriorityFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            if (!string.IsNullOrEmpty(AssignedToFilter) && (null == i.AssignedTo || -1 == i.AssignedTo.IndexOf(AssignedToFilter, StringComparison.CurrentCultureIgnoreCase)))
                return false;

            return true;
        }

        public ObservableCollection<IssueViewModel> Issues { get; private set; }

        /// <summary>
        /// Setting the value starts the spinner forever, and clearing it sets a zero repeat count.
        /// Every change re-notifies ShowIssuesList and re-evaluates both commands on the
        /// dispatcher.
        /// </summary>
        public bool IsLoading {
            get { return _isloading; }
            set {
                if (_isloading == value)
                    return;
                _isloading = value;
                if (_isloading) {
                    CircularProgressCtrl.Spinner.RepeatBehavior = RepeatBehavior.Forever;
                } else {
                    CircularProgressCtrl.Spinner.RepeatBehavior = new RepeatBehavior(0);
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsLoading));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowIssuesList));
                
                CurrentApp.Dispatcher.Invoke(() =>
                {
                    ReloadCmd.RaiseCanExecuteChanged();
                    CreateIssueCmd.RaiseCanExecuteChanged();
                });
            }
        }

        public bool ShowIssuesList {
            get { return !IsLoading; }
        }

        /// <summary>
        /// Counts only Closed equal to false, so an issue with a null Closed is counted neither
        /// here nor in ClosedIssues, though MyIssues can still count it.
        /// </summary>
        public int OpenedIssues {
            get { return Issues.Count(i => i.Closed == false); }
        }

        public int ClosedIssues {
            get { return Issues.Count(i => i.Closed == true); }
        }

        /// <summary>
        /// Counts issues not known to be closed whose AssignedTo exactly matches the current user's
        /// display name.
        /// </summary>
        public int MyIssues {
            get { return Issues.Count(i => i.Closed != true && i.AssignedTo == CurrentUserFullName); }
        }

        public IssueClassViewModel SelectedClass {
            get { return _selectedClass; }
            set {
                // Each real change reloads the issues for the new class. ReloadIssues itself
                // returns early while IsLoading is true.
                if (_selectedClass == value)
                    return;

                _selectedClass = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedClass));

                CreateIssueCmd.RaiseCanExecuteChanged();
                ReloadIssues();
            }
        }

        public void CreateIssueCmdExecute(object parameter)
        {
            Issue issue;
            try {
                if (null == _selectedClass) {
                    IrsClient.MsgProvider.LogMessage(LocalizedStrings.FailedCreatIssueNoCategorySelected, LogSeverity.Error, false);
                    IrsClient.MsgProvider.MsgBox(LocalizedStrings.FailedCreatIssueNoCategorySelected, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                } 
                // Only approved form definitions of the selected class are offered, and the first
                // one is preselected in the dialog.
                var formDefinitions = _project.GetFormDefinitionByClass(_selectedClass.Object).Where(fd => fd.IsApproved).ToList();
                var selectedFormDefinition = formDefinitions.FirstOrDefault();
                if (null == selectedFormDefinition) {
                    IrsClient.MsgProvider.LogMessage(LocalizedStrings.NoApprovedFormsInProjectCategory, LogSeverity.Error, false);
                    IrsClient.MsgProvider.MsgBox(LocalizedStrings.NoApprovedFormsInProjectCategory, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                else
                {
                    // Select a form from several desired forms.
                    var formDefinitionsVm = new FormDefinitionsVm{ FormDefinitions = formDefinitions, SelectedFormDefinition = selectedFormDefinition };
                    // Show the Dialog.
                    var dlg = new SelectFormDlg(){ FormDefinitionsVm = formDefinitionsVm };
                    var result = dlg.ShowDialog();
                    // ShowDialog returns a nullable bool, and only an explicit false cancels; a
                    // null result goes on to create the issue.
                    if (result == false)
                        return;
                    
                    // The chosen definition is fetched again by FormId to confirm it still exists
                    // and is still approved before the issue is built from it.
                    var refreshedinstance = _project.RequestFormDefinitionInst(formDefinitionsVm.SelectedFormDefinition.FormId);
                    // refreshedinstance could be null because of error or if the record is deleted on the server.
                    // refreshedinstance could be unapproved because of unapproving the form on the server.
                    if (null == refreshedinstance || !refreshedinstance.FormDefinition.IsApproved) {
                        // Refresh the combobox list
                        formDefinitionsVm.SelectedFormDefinition.ResetToInstance(refreshedinstance);
                        
                        IrsClient.MsgProvider.LogMessage(LocalizedStrings.ChosenFormIsNotApprovedInProjectCategory, LogSeverity.Error, false);
                        IrsClient.MsgProvider.MsgBox(LocalizedStrings.ChosenFormIsNotApprovedInProjectCategory, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        // Refresh the issue list.
                        ReloadCmdExecute(null);
                        return;
                    }
                    // Uses the definition picked in the dialog rather than the first approved one.
                    selectedFormDefinition = formDefinitionsVm.SelectedFormDefinition;
                }

                issue = new Issue(_selectedClass.ClassName, selectedFormDefinition, "Subject 1", "Model 1", Project);
            } catch (Exception e) {
                // Any failure while looking up forms or building the issue is logged with its
                // exception and reported once, and no editor opens.
                IrsClient.MsgProvider.LogMessage("", LogSeverity.Error, false, e);
                IrsClient.MsgProvider.MsgBox(LocalizedStrings.IssuesListViewModel_CreateIssueCmdExecute_Failed_to_create_the_issue_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // Issue creating interception.
            if (null != ObservableCommand.Observer && !ObservableCommand.Observer.InitialiseParameter(CreateIssueCmd, issue))
                return;
            var issueVm = new IssueViewModel(issue, this){ IsNew = true };
            issueVm.EditIssue();
            // The list is reloaded only when editing cleared IsNew on the view model.
            if (!issueVm.IsNew)
                ReloadCmdExecute(null);
        }

        public bool CreateIssueCmdCanExecute(object parameter)
        {
            // Creating an issue needs a selected class and no load in progress.
            return !IsLoading && (null != _selectedClass);
        }


        public bool SmallIcons {
            get { return !LargeIcons; }
        }

        public bool LargeIcons { get; set; }

        public void UpdateCommandsAvailability()
        {
            ReloadCmd.RaiseCanExecuteChanged();
            CreateIssueCmd.RaiseCanExecuteChanged();
            
            // Raises CanExecuteChanged for every non-null context-menu command of every issue,
            // running across thread-pool threads through Parallel.ForEach.
            Parallel.ForEach( Issues, issue => issue.ContextMenuItems.Where( itm => itm.ItemCommand != null ).ToList().ForEach( itm => itm.ItemCommand.RaiseCanExecuteChanged() ) );
        }

        public bool ShowDetails {
            get { return _showDetails; }
            set {
                if (_showDetails == value)
                    return;
                _showDetails = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ShowDetails));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DetailsVisibility));
            }
        }

        public DataGridRowDetailsVisibilityMode DetailsVisibility {
            // Row details appear only for the selected row while ShowDetails is true, and are
            // collapsed otherwise.
            get { return ShowDetails ? DataGridRowDetailsVisibilityMode.VisibleWhenSelected : DataGridRowDetailsVisibilityMode.Collapsed; }
        }

        public bool AttachmentsSelected { get; set; }

        public bool PropertiesSelected { get; set; }

        public bool CommentsSelected { get; set; }

        public IssueViewModel SelectedIssue {
            get { return _selectedIssue; }
            set {
                if (_selectedIssue == value)
                    return;

                _selectedIssue = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedIssue));
            }
        }

        public string IssuesWorkflowDescription {
            get { return _issuesWorkflowDescription; }
            set {
                // Unlike the other setters there is no equality check, so every assignment raises
                // a change notification.
                _issuesWorkflowDescription = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IssuesWorkflowDescription));
            }
        }
    }
}
