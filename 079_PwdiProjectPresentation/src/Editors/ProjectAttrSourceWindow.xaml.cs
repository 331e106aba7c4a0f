/*
 * A WPF dialog edits one project attribute source: the user names it and links it to a Connect
 * project, a PW work area, or both. Assigning the view model through the window's
 * ProjectAttrSourceEditorViewModel property also gives it a back-reference to the window, which
 * the browse commands and the background attribute load use. Setting ProjectAttrSource copies the
 * object's values into editable fields, takes the same-named entry out of Sources, and fills the
 * attribute preview. Each browse or remove command changes those fields, raises change
 * notifications and reloads the preview. OK validates the fields, writes them back to the original
 * object and closes with DialogResult true.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;

using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Controls;

using Bentley.Connect.Client.API.V1.Interface;

using PwdiProject;
using PwdiProjectPresentationDms;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;

using Ump = PwdiProjectPresentation.Messages.Ump;

namespace PwdiProjectPresentation.Editors
{
    public partial class ProjectAttrSourceWindow : Window
    {
        public ProjectAttrSourceWindow(System.Windows.Window ownerWindow = null)
        {
            // With no owner given, the dialog is parented to the native handle in
            // ProjectBrowserViewModel.MainWindow through WindowInteropHelper instead of a WPF
            // Owner.
            if (ownerWindow == null)
            {
                var wih = new WindowInteropHelper(this);
                wih.Owner = ProjectBrowserViewModel.MainWindow;
            }
            else
            {
                Owner = ownerWindow;
            }

            InitializeComponent();

            new WindowLocationHolder(this, "ProjectAttrSource", false);

            Loaded += (sender, e) =>
            {
                // Moves keyboard focus to the first focusable control once the window is loaded.
                MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            };
            
            SourceInitialized += (x, y) =>
            {
                // This is deferred to SourceInitialized, the first point at which the window's
                // native handle exists.
                this.HideMinimizeAndMaximizeButtons();
            };
        }
        DataGridColumnResizer _ColumnResizer;
        /// <summary>
        /// The resizer is built on first access rather than in the constructor, so it wraps the
        /// grid created by InitializeComponent and is then reused on every layout pass.
        /// </summary>
        DataGridColumnResizer ColumnResizer
        {
            get 
            {
                if (_ColumnResizer == null)
                {
                    _ColumnResizer = new DataGridColumnResizer(grid);
                }
                return _ColumnResizer;
            }
        }

        private void LayoutUpdate(object sender, EventArgs e)
        {
            ColumnResizer.TwoColumnResize();
        }

        public ProjectAttrSourceEditorViewModel ProjectAttrSourceEditorViewModel
        {
            get
            {
                return DataContext as ProjectAttrSourceEditorViewModel;
            }
            // The window back-reference is stored before DataContext is set, because the commands
            // need it. A null value throws here.
            set
            {
                value.ProjectAttrSourceWindow = this;
                DataContext = value;
            }
        }

        /// <summary>
        /// If validation fails, the dialog stays open and nothing is written. Changes reach the
        /// source object only after validation, and DialogResult true tells the ShowDialog caller
        /// to use them.
        /// </summary>
        void Ok_Click(object sender, RoutedEventArgs e)
        {
            if (!ProjectAttrSourceEditorViewModel.ValidateChanges())
                return;

            ProjectAttrSourceEditorViewModel.ApplyChangesToObject();

            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Closing without ApplyChangesToObject leaves the source object unchanged, and ShowDialog
        /// returns false because DialogResult is never set.
        /// </summary>
        void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }

    /// <summary>
    /// Wraps an IAttributeSource whose AttrSource is a ProjectAttributesSource. Name reads and
    /// writes through to that inner object and raises PropertyChanged, so views bound to the
    /// wrapper see renames. All other members forward to the wrapped source.
    /// </summary>
    public class ProjectAttributesSourceVM : PropertyObservable, IAttributeSource
    {
        private IAttributeSource MainSource { get; set; }
        private ProjectAttributesSource ProjSource { get; set; }
        public ProjectAttributesSourceVM (IAttributeSource projAttrSource)
        {
            if (projAttrSource == null)
                throw new ArgumentNullException("projAttrSource");
            MainSource = projAttrSource;
            // The `is` test is also false for a null AttrSource, so both a null value and a wrong
            // type throw here.
            if (!(projAttrSource.AttrSource is ProjectAttributesSource))
                throw new ArgumentNullException("projAttrSource.AttrSource", "Parameter is null or has incorrect type (not ProjectAttributesSource)");
            ProjSource = projAttrSource.AttrSource as ProjectAttributesSource;
        }

        public string Name
        {
            get { return ProjSource.Name; }
            set
            {
                ProjSource.Name = value;
                base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            }
        }

        public IEnumerable<IAttribute> Attributes { get { return MainSource.Attributes; } }
        public object AttrSource { get { return MainSource.AttrSource; } }
        public string Type { get { return MainSource.Type; } }
        public void InvalidateAttributes() { MainSource.InvalidateAttributes(); }
    }

    public class ProjectAttrSourceEditorViewModel : PropertyObservable
    {
        /// <summary>
        /// The object being edited. It is read when the dialog is set up and written only by
        /// ApplyChangesToObject.
        /// </summary>
        ProjectAttributesSource _projectAttrSource;
        /// <summary>
        /// The Sources entry that shares the edited object's name. It is kept so that a rename can
        /// also be pushed to it.
        /// </summary>
        IAttributeSource _editedSourceItem;
        string _name;
        bool _attributesAreLoading;
        
        public ProjectAttrSourceEditorViewModel(IList<IAttributeSource> sources, ProjectAttributesSource attrSource)
        {
            BrowsePwCmd = new RelayCommand(BrowsePwCmdCanExecute, BrowsePwCmdExecute);
            BrowseConnectCmd = new RelayCommand(BrowseConnectCmdCanExecute, BrowseConnectCmdExecute);
            RemovePwCmd = new RelayCommand(RemovePwCmdCanExecute, RemovePwCmdExecute);
            RemoveConnectCmd = new RelayCommand(RemoveConnectCmdCanExecute, RemoveConnectCmdExecute);
            AtttributesWithValues = new ObservableCollection<AttributeWithValue>();

            // The list is copied, so removing the edited entry below does not change the caller's
            // list.
            Sources = sources.ToList();
            ProjectAttrSource = attrSource;
        }

        #region Commands

        /// <summary>
        /// Each remove command is enabled only while there is a link to remove. Its
        /// CanExecuteChanged is raised by hand after each change.
        /// </summary>
        public bool RemovePwCmdCanExecute(object parameter) { return WorkArea != null; }
        public bool RemoveConnectCmdCanExecute(object parameter) { return !string.IsNullOrEmpty(ConnectedProjectId); }
        public bool BrowseConnectCmdCanExecute(object parameter) { return true; }
        public bool BrowsePwCmdCanExecute(object parameter) { return true; }

        #endregion


        #region Properties

        public ProjectAttributesSource ProjectAttrSource
        {
            get
            {
                return _projectAttrSource;
            }
            set
            {
                // The value must not be null. The first source with the same name is taken out of
                // Sources, so name checks skip the source being edited. For example, with sources
                // "A" and "B" and "B" being edited, Sources becomes ["A"]: keeping "B" passes
                // ValidateChanges, but "A" fails.
                _projectAttrSource = value;

                ConnectedProjectName = value.ConnectedProjectName;
                ConnectedProjectId = value.ConnectedProjectId;
                WorkArea = value.WorkArea;
                Name = value.Name;

                var sourceItem = Sources.FirstOrDefault(s => s.Name == _projectAttrSource.Name);
                if (sourceItem != null)
                {
                    Sources.Remove(sourceItem);
                    _editedSourceItem = sourceItem;
                }

                PopulateAttributes();
            }
        }

        public IList<IAttributeSource> Sources { get; private set; }
        #endregion

        #region Commands

        /// <summary>
        /// Clears only the Connect link. OkEnabled is re-raised because the source becomes invalid
        /// if no work area is left either.
        /// </summary>
        public void RemoveConnectCmdExecute(object parameter)
        {
            ConnectedProjectId = "";
            ConnectedProjectName = "";
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectId));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectName));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            RemoveConnectCmd.RaiseCanExecuteChanged();

            PopulateAttributes();
        }

        /// <summary>
        /// Drops the work area link, re-raises notifications for all shown fields and OkEnabled,
        /// and reloads the preview.
        /// </summary>
        public void RemovePwCmdExecute(object parameter)
        {
            WorkArea = null;
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WorkArea));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectId));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectName));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            RemovePwCmd.RaiseCanExecuteChanged();

            PopulateAttributes();
        }

        public void BrowseConnectCmdExecute(object parameter)
        {
            // The window is disabled while the chooser is open, which is parented to its native
            // handle. It is re-enabled on both the cancel path and the success path.
            ProjectAttrSourceWindow.IsEnabled = false;
            string projID = "";
            string projName = "";
            IntPtr handle = new WindowInteropHelper(ProjectAttrSourceWindow).Handle;
            // A false result means the user cancelled, so all fields stay as they were.
            if (!ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowseConnectCmdExecute_Select_Project, 0, ref projID, ref projName, handle))
            {
                ProjectAttrSourceWindow.IsEnabled = true;
                return;
            }
            ProjectAttrSourceWindow.IsEnabled = true;

            // A name the user typed is kept. The project name is used only when the name is empty.
            if (string.IsNullOrEmpty(Name))
                Name = projName;

            ConnectedProjectId = projID;
            ConnectedProjectName = projName;
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectId));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectName));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            RemovePwCmd.RaiseCanExecuteChanged();
            RemoveConnectCmd.RaiseCanExecuteChanged();

            PopulateAttributes();
        }

        public void BrowsePwCmdExecute(object parameter)
        {
            ProjectAttrSourceWindow.IsEnabled = false;
            // The folder dialog starts at the current work area's parent repository id, or "" when
            // there is none, and writes the chosen folder id back through the ref argument.
            string folderID = WorkArea != null ? WorkArea.ParentRepositoryId : "";
            var selString = Dms.Provider.UI.SelectFolder(LocalizedStrings.FolderEditorViewModel_BrowsePwCmdExecute_Select_folder_to_link, true, false, ref folderID, true);
            if (selString != DmsApi.DmsDialogResult.OK)
            {
                ProjectAttrSourceWindow.IsEnabled = true;
                return;
            }
            ProjectAttrSourceWindow.IsEnabled = true;

            // A folder that is not a project, or one with no properties, is rejected with a
            // message. Both cases return with all fields unchanged and no preview reload.
            if (!Dms.Provider.Folder.IsProject(folderID))
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_Selected_folder_is_not_a_Work_Area, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
            if (Dms.Provider.Folder.GetProperties(folderID).Count == 0)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_Selected_Work_Area_have_no_properties_, LocalizedStrings.Warning, MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            if (string.IsNullOrEmpty(Name))
                Name = Dms.Provider.Folder.GetName(folderID);

            // Each successful browse replaces WorkArea with a new reference. Its OriginalName
            // takes Name after the default above has been applied.
            WorkArea = new RepositoryObjectRef()
            {
                Repository = new Repository() { RepositoryType = RepositoryType.PW },
                RepositoryId = folderID,
                RepositoryPath = Dms.Provider.Folder.GetMoniker(folderID),
                OriginalName = Name
            };
            // The work area's connected project is used only when no Connect project is set, so an
            // explicit Connect choice wins. Guid.Empty means the folder has none. If the project
            // info cannot be read, a warning is shown and the work area is kept without a Connect
            // link.
            if (string.IsNullOrEmpty(ConnectedProjectId))
            {
                var projID = Dms.Provider.Folder.GetConnectedProject(folderID);
                if (projID != Guid.Empty)
                {
                    IProjectInfo projInfo = ConnectClient.ConnectClient.Instance.GetProjectInfo(projID.ToString());
                    if (projInfo != null)
                    {
                        ConnectedProjectName = projInfo.Name;
                        ConnectedProjectId = projID.ToString();
                    }
                    else
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_The_ProjectWise_project_associated_with_Work_Area_is_not_available, LocalizedStrings.Warning, MessageBoxButton.OK, MessageBoxImage.Warning);
                    }

                }
            }

            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WorkArea));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectId));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectedProjectName));
            base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            RemovePwCmd.RaiseCanExecuteChanged();
            RemoveConnectCmd.RaiseCanExecuteChanged();

            PopulateAttributes();
        }


        public RelayCommand BrowsePwCmd { get; set; }
        public RelayCommand BrowseConnectCmd { get; set; }
        public RelayCommand RemovePwCmd { get; set; }
        public RelayCommand RemoveConnectCmd { get; set; }

        #endregion

        #region Fields Accessors

        /// <summary>
        /// Equal values are ignored. OkEnabled is raised because it depends on Name.
        /// </summary>
        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                if (_name == value)
                    return;
                _name = value;
                base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            }
        }
        public string ConnectedProjectName { get; private set; }
        public string ConnectedProjectId { get; private set; }
        public RepositoryObjectRef WorkArea { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Name must be non-empty and must not equal, by case-sensitive string equality, the name
        /// of any other source. Each failure shows its own message and returns false.
        /// </summary>
        public bool ValidateChanges()
        {
            if (string.IsNullOrEmpty(Name))
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceWindow_ValidateChanges_Mapping_Source_name_is_empty_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }
            if (Sources.FirstOrDefault(s => s.Name == Name) != null)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceWindow_ValidateChanges_Mapping_Source_name_already_exists_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }
            return true;
        }

        public void ApplyChangesToObject()
        {
            // SourceWasChanged is set only when the Connect id or the work area differs, and it is
            // never cleared here. A change that only renames the source leaves it false.
            if (_projectAttrSource.ConnectedProjectId != ConnectedProjectId ||
                _projectAttrSource.WorkArea != WorkArea)
                this.SourceWasChanged = true;

            _projectAttrSource.ConnectedProjectName = ConnectedProjectName;
            _projectAttrSource.ConnectedProjectId = ConnectedProjectId;
            _projectAttrSource.WorkArea = WorkArea;
            if (_projectAttrSource.Name != Name)
            {
                _projectAttrSource.Name = Name;
                // A rename is copied to the wrapper as well, so views bound to it refresh through
                // its PropertyChanged.
                if (_editedSourceItem is ProjectAttributesSourceVM)
                    (_editedSourceItem as ProjectAttributesSourceVM).Name = Name;
            }
        }

        public bool SourceWasChanged { get; set; }

        #endregion
        
        #region Validation

        
        public bool IsValidSource
        {
            get
            {
                // A source is valid when it has a name and at least one link. For example, name
                // "X" with only a work area passes, and name "X" with neither link fails.
                return !string.IsNullOrEmpty(Name) && (
                    !string.IsNullOrEmpty(ConnectedProjectId) ||
                    WorkArea != null);
            }
        }

        public bool OkEnabled
        {
            get
            {
                return IsValidSource;
            }
        }

        #endregion


        /// <summary>
        /// The preview reads from a temporary ProjectAttributesSource built from the current
        /// fields, not from the edited object. Attributes are read on a worker task only when just
        /// a Connect project is linked. In every other case they are read synchronously.
        /// </summary>
        void PopulateAttributes()
        {
            AtttributesWithValues.Clear();
            var reader = new ProjectAttrReader(new ProjectAttributesSource() { ConnectedProjectId = this.ConnectedProjectId, WorkArea = WorkArea });
            if (!String.IsNullOrEmpty(ConnectedProjectId) && WorkArea == null)
            {
                AttributesAreLoading = true;
                Task.Factory.StartNew(() => reader.Attributes).ContinueWith(t =>
                {
                    // The results are added through the window's Dispatcher, because the
                    // collection is bound to the UI and must be changed on the UI thread.
                    ProjectAttrSourceWindow.Dispatcher.Invoke(new Action(() =>
                    {
                        foreach (var attr in t.Result)
                            AtttributesWithValues.Add(new AttributeWithValue(attr));
                        AttributesAreLoading = false;
                    }));
                });
            }
            else
            {
                foreach (var attr in reader.Attributes)
                    AtttributesWithValues.Add(new AttributeWithValue(attr));
            }
        }

        public bool AttributesAreLoading
        {
            get
            {
                return _attributesAreLoading;
            }
            // Both properties are raised, because AttributesAreReady is derived from this flag.
            set
            {
                if (_attributesAreLoading == value)
                    return;
                _attributesAreLoading = value;
                base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AttributesAreLoading));
                base.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AttributesAreReady));
            }
        }
        public bool AttributesAreReady { get { return !AttributesAreLoading; } }

        public ObservableCollection<AttributeWithValue> AtttributesWithValues { get; set; }
        /// <summary>
        /// The window's view-model setter assigns this. The browse commands and the background load
        /// dereference it, so it must be set before they run.
        /// </summary>
        public ProjectAttrSourceWindow ProjectAttrSourceWindow { get; set; }
    }
}
