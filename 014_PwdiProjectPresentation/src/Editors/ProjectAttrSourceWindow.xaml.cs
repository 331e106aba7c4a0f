/*
 * A modal dialog edits one project attribute source. The user names it, links it to a DMS
 * work-area folder, a Connect project, or both, and sees a preview of the attributes those links
 * give. The window receives its view model through the ProjectAttrSourceEditorViewModel property,
 * which also gives the model a back-reference. The model uses that reference to disable the window
 * while pickers are open and to marshal background reads onto the window's dispatcher. The model
 * edits copies of the source's fields and writes them back only when OK passes ValidateChanges.
 * ProjectAttributesSourceVM wraps a listed source so that renaming it raises change notification.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Resources;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using Bentley.Connect.Client.API.V1.Interface;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentationDms;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for ProjectAttrSourceWindow.xaml
    /// </summary>
    public partial class ProjectAttrSourceWindow : Window
    {

        /// <summary>
        /// With no WPF owner, the dialog is owned through its native handle. The owner is set
        /// before InitializeComponent, so it is already in place when the window is first shown.
        /// </summary>
        public ProjectAttrSourceWindow(Window ownerWindow = null)
        {
            if (ownerWindow == null)
            {
                System.Windows.Interop.WindowInteropHelper helper = new System.Windows.Interop.WindowInteropHelper(this);
                // WindowInteropHelper.Owner takes an IntPtr, so ProjectBrowserViewModel.MainWindow
                // is a native window handle here.
                helper.Owner = ProjectBrowserViewModel.MainWindow;
            }
            else
            {
                this.Owner = ownerWindow;
            }
            InitializeComponent();
            var locationHolder = new WindowLocationHolder(this, "ProjectAttrSource");

            this.Loaded +=
                (sender, e) =>
                {                    
                    // After loading, focus moves to the first focusable control, so the keyboard
                    // works without a click.
                    this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                };

            // SourceInitialized fires once the native handle exists, and the caption buttons can
            // only be hidden after that point.
            this.SourceInitialized += (x, y) =>
            {
                ((ProjectAttrSourceWindow)this).HideMinimizeAndMaximizeButtons();
            };
        }

        /// <summary>
        /// Created lazily because the XAML-named grid is assigned only by InitializeComponent.
        /// </summary>
        DataGridColumnResizer _ColumnResizer;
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
        /// <summary>
        /// Each layout pass resizes the grid's two columns through the single shared resizer.
        /// </summary>
        private void LayoutUpdate(object sender, EventArgs e)
        {
            this.ColumnResizer.TwoColumnResize();
        }

        /// <summary>
        /// The getter returns null when DataContext holds another type. The setter stores the
        /// back-reference before binding. That order matters because the browse commands and the
        /// background attribute read both use ProjectAttrSourceWindow.
        /// </summary>
        public ProjectAttrSourceEditorViewModel ProjectAttrSourceEditorViewModel
        {
            get
            {
                return this.DataContext as ProjectAttrSourceEditorViewModel;
            }
            set
            {
                value.ProjectAttrSourceWindow = this;
                this.DataContext = value;
            }
        }
        /// <summary>
        /// A failed validation has already shown its message box, and the window stays open. Only a
        /// valid edit is written back to the source object before the dialog returns true.
        /// </summary>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            if (!this.ProjectAttrSourceEditorViewModel.ValidateChanges())
            {
                return;
            }

            this.ProjectAttrSourceEditorViewModel.ApplyChangesToObject();

            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Closing without setting DialogResult makes ShowDialog return false, and
        /// ApplyChangesToObject is never called, so the source object is left unchanged.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
    /// <summary>
    /// Wraps an IAttributeSource whose AttrSource is a ProjectAttributesSource. Name reads and
    /// writes that inner object and raises PropertyChanged, so bound lists show a rename. Every
    /// other member passes straight through to MainSource.
    /// </summary>
    public class ProjectAttributesSourceVM : PropertyObservable, IAttributeSource
    {
        IAttributeSource MainSource { get; set; }
        private ProjectAttributesSource ProjSource { get; set; }  //just for type-cast convenience

        public ProjectAttributesSourceVM(IAttributeSource projAttrSource)
        {
            if (projAttrSource == null)
            {
                throw new ArgumentNullException("projAttrSource");
            }
            this.MainSource = projAttrSource;
            // A null AttrSource and an AttrSource of another type both fail the is-check. Either
            // case raises ArgumentNullException.
            if (!(projAttrSource.AttrSource is ProjectAttributesSource))
            {
                throw new ArgumentNullException("projAttrSource.AttrSource", "Parameter is null or has incorrect type (not ProjectAttributesSource)");
            }
            this.ProjSource = projAttrSource.AttrSource as ProjectAttributesSource;
        }

        public string Name
        {
            get
            {
                return ProjSource.Name;
            }
            set
            {
                ProjSource.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            }
        }
        //The other members of IAttributeSource don't require any changes



        #region IAttributeSource Members

        public IEnumerable<IAttribute> Attributes
        {
            get { return this.MainSource.Attributes; }
        }

        public object AttrSource
        {
            get { return this.MainSource.AttrSource; }
        }

        public string Type
        {
            get { return this.MainSource.Type; }
        }

        public void InvalidateAttributes()
        {
            this.MainSource.InvalidateAttributes();
        }

        #endregion
    }

    /// <summary>
    /// Holds editable copies of a source's name, Connect project and work area. It exposes commands
    /// to browse for or remove either link, and refills the attribute preview after every link
    /// change. The dialog must call ValidateChanges and then ApplyChangesToObject to write the
    /// copies back.
    /// </summary>
    public class ProjectAttrSourceEditorViewModel : PropertyObservable
    {
        PwdiProject.ProjectAttributesSource _projectAttrSource;
        /// <summary>
        /// The commands and the attribute collection must exist before ProjectAttrSource is
        /// assigned, because its setter fills that collection. ToList copies the caller's list, so
        /// the setter's removal of the edited entry leaves the caller's list unchanged.
        /// </summary>
        public ProjectAttrSourceEditorViewModel(IList<IAttributeSource> sources, PwdiProject.ProjectAttributesSource attrSource)
        {
            this.BrowsePwCmd = new RelayCommand(BrowsePwCmdCanExecute, BrowsePwCmdExecute);
            this.BrowseConnectCmd = new RelayCommand(BrowseConnectCmdCanExecute, BrowseConnectCmdExecute);
            this.RemovePwCmd = new RelayCommand(RemovePwCmdCanExecute, RemovePwCmdExecute);
            this.RemoveConnectCmd = new RelayCommand(RemoveConnectCmdCanExecute, RemoveConnectCmdExecute);
            this.AtttributesWithValues = new ObservableCollection<AttributeWithValue>();

            this.Sources = sources.ToList();
            this.ProjectAttrSource = attrSource;           
        }
        /// <summary>
        /// Removing the work area is offered only while one is linked.
        /// </summary>
        public bool RemovePwCmdCanExecute(object parameter)
        {
            return this.WorkArea != null;
        }

        /// <summary>
        /// Removing the Connect link is offered only while a project id is set. An empty string
        /// counts as no link.
        /// </summary>
        public bool RemoveConnectCmdCanExecute(object parameter)
        {
            return !string.IsNullOrEmpty(this.ConnectedProjectId);
        }

        public bool BrowseConnectCmdCanExecute(object parameter)
        {
            return true;
        }
        public bool BrowsePwCmdCanExecute(object parameter)
        {
            return true;
        }
        /// <summary>
        /// The Sources entry that carried the edited source's original name, kept so that
        /// ApplyChangesToObject can rename it too.
        /// </summary>
        IAttributeSource _editedSourceItem;
        public PwdiProject.ProjectAttributesSource ProjectAttrSource
        {
            get
            {
                return this._projectAttrSource;
            }
            // Copies every field from the given source. A null value throws on the first property
            // access. Name goes through its setter so that OkEnabled is re-evaluated.
            set
            {               
                this._projectAttrSource = value;
                this.ConnectedProjectName = value.ConnectedProjectName;
                this.ConnectedProjectId = value.ConnectedProjectId;
                this.WorkArea = value.WorkArea;
                Name = value.Name;
               
                // The first entry with the same name is taken out of Sources so ValidateChanges
                // does not report the source's own name as a duplicate. Example: with sources A
                // and B and B being edited, Sources becomes [A]; keeping the name B passes, while
                // renaming it to A fails.
                var unseenSource = this.Sources.FirstOrDefault(s => s.Name == this._projectAttrSource.Name);
                if (unseenSource != null)       //Probably comes from the same source item
                {
                    this.Sources.Remove(unseenSource);
                    _editedSourceItem = unseenSource;
                }
                PopulateAttributes();                
            }
        }

        public IList<IAttributeSource> Sources
        {
            get;
            private set;
        }
        /// <summary>
        /// Clears only the Connect link. Any work area stays, and the preview is rebuilt from
        /// whatever link remains.
        /// </summary>
        public void RemoveConnectCmdExecute(object parameter)
        {
            this.ConnectedProjectId = "";
            this.ConnectedProjectName = "";
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectId));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectName));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => OkEnabled));
            this.RemoveConnectCmd.RaiseCanExecuteChanged();
            PopulateAttributes();
        }

        /// <summary>
        /// Clears only the work area. A Connect project that was filled in from that work area
        /// stays linked.
        /// </summary>
        public void RemovePwCmdExecute(object parameter)
        {
            this.WorkArea = null;
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<RepositoryObjectRef>(() => WorkArea));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectId));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectName));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => OkEnabled));
            this.RemovePwCmd.RaiseCanExecuteChanged();
            PopulateAttributes();
        }

        /// <summary>
        /// The window is disabled while the modal project chooser is open, with the window's handle
        /// as its parent. A cancelled choice re-enables it and leaves every field as it was.
        /// </summary>
        public void BrowseConnectCmdExecute(object parameter)
        {
            this.ProjectAttrSourceWindow.IsEnabled = false;
            string sProjectGuid = "", sProjectName = "";
            var hwnd = (new System.Windows.Interop.WindowInteropHelper(this.ProjectAttrSourceWindow)).Handle;
            if (!ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowseConnectCmdExecute_Select_Project,0, ref sProjectGuid, ref sProjectName, hwnd))
            {
                this.ProjectAttrSourceWindow.IsEnabled = true;
                return;
            }
            this.ProjectAttrSourceWindow.IsEnabled = true;
            // The project name becomes the source name only when no name has been entered, so a
            // name the user typed is kept.
            if (string.IsNullOrEmpty(this.Name))
            {
                this.Name = sProjectName;
            }
            this.ConnectedProjectId = sProjectGuid;
            this.ConnectedProjectName = sProjectName;
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectId));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectName)); 
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => OkEnabled));            
            this.RemovePwCmd.RaiseCanExecuteChanged();
            this.RemoveConnectCmd.RaiseCanExecuteChanged();
            PopulateAttributes();
        }

        public void BrowsePwCmdExecute(object parameter)
        {
            ProjectAttrSourceWindow.IsEnabled = false;
            // The folder picker starts from the current work area's ParentRepositoryId, or from an
            // empty selection when there is no work area.
            string sel = null == WorkArea ? "" : WorkArea.ParentRepositoryId;

            if (Dms.Provider.UI.SelectFolder(LocalizedStrings.FolderEditorViewModel_BrowsePwCmdExecute_Select_folder_to_link, true, false, ref sel, true) != DmsApi.DmsDialogResult.OK)
            {
                ProjectAttrSourceWindow.IsEnabled = true;
                return;
            }
            ProjectAttrSourceWindow.IsEnabled = true;
            // A folder that is not a project shows an error and returns, leaving the previous work
            // area and name unchanged.
            if (!Dms.Provider.Folder.IsProject(sel))
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_Selected_folder_is_not_a_Work_Area, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            if (string.IsNullOrEmpty(this.Name))
            {
                this.Name = Dms.Provider.Folder.GetName(sel);
            }

            // Built after the default name is applied, so OriginalName holds either the user's
            // name or the folder's name.
            this.WorkArea = new RepositoryObjectRef()
            {
                Repository = new Repository { RepositoryType = RepositoryType.Work },
                RepositoryId = sel,
                RepositoryPath = Dms.Provider.Folder.GetMoniker(sel),
                OriginalName = this.Name
            };

            // A work area with no properties is still linked; the user only gets a warning.
            var properties = Dms.Provider.Folder.GetProperties(sel);
            if (properties.Count == 0)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_Selected_Work_Area_have_no_properties_, LocalizedStrings.Warning, MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            // A Connect project is filled in from the folder's association only if none is linked
            // yet. Guid.Empty means the folder has no association. A failed project lookup shows a
            // warning and leaves the Connect fields empty.
            if (string.IsNullOrEmpty(this.ConnectedProjectId))
            {
                var connectedId = Dms.Provider.Folder.GetConnectedProject(sel);
                if (connectedId != Guid.Empty)
                {
                    var connectSrcPj = ConnectClient.ConnectClient.Instance.GetProjectInfo(connectedId.ToString());
                    if (connectSrcPj != null)
                    {
                        this.ConnectedProjectName = connectSrcPj.Name;
                        this.ConnectedProjectId = connectedId.ToString();
                    }
                    else
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceEditorViewModel_BrowsePwCmdExecute_The_ProjectWise_project_associated_with_Work_Area_is_not_available, LocalizedStrings.Warning,
                            MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
            }
            // The private setters and WorkArea raise no notifications themselves, so every changed
            // value and OkEnabled are announced here. The command states are refreshed afterwards.
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<RepositoryObjectRef>(() => WorkArea));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectId));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => ConnectedProjectName));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => OkEnabled));
            this.RemovePwCmd.RaiseCanExecuteChanged();
            this.RemoveConnectCmd.RaiseCanExecuteChanged();
            PopulateAttributes();
        }


        public RelayCommand BrowsePwCmd
        {
            get;
            set;
        }

        public RelayCommand BrowseConnectCmd
        {
            get;
            set;
        }

        public RelayCommand RemovePwCmd
        {
            get;
            set;
        }

        public RelayCommand RemoveConnectCmd
        {
            get;
            set;
        }
        /// <summary>
        /// Assigning an equal value does nothing. The setter announces only OkEnabled, so code that
        /// changes Name also raises Name itself.
        /// </summary>
        string _name;
        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                if (_name == value)
                {
                    return;
                }
                _name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => OkEnabled));
            }
        }
        /// <summary>
        /// Changed only by this class, through the browse and remove commands and the
        /// ProjectAttrSource setter, and with no notification of its own.
        /// </summary>
        public string ConnectedProjectName
        {
            get;
            private set;
        }
        public string ConnectedProjectId
        {
            get;
            private set;
        }

        /// <summary>
        /// Setting this raises no notification; the commands announce WorkArea after they change
        /// it.
        /// </summary>
        public RepositoryObjectRef WorkArea
        {
            get;
            set;
        }

        #region Source ok/cancel

        /// <summary>
        /// Returns false after showing an error when the name is empty or already used by another
        /// listed source. The comparison uses string equality and is case-sensitive.
        /// </summary>
        public bool ValidateChanges()
        {            
            if (string.IsNullOrEmpty(this.Name))
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceWindow_ValidateChanges_Mapping_Source_name_is_empty_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }
            if (this.Sources.FirstOrDefault(s => s.Name == this.Name) != null)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectAttrSourceWindow_ValidateChanges_Mapping_Source_name_already_exists_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }
            return true;                   
        }
        /// <summary>
        /// SourceWasChanged becomes true when the Connect id or the WorkArea differs from the
        /// stored one. A rename alone does not set it, and nothing here resets it to false.
        /// </summary>
        public void ApplyChangesToObject()
        {
            if (this._projectAttrSource.ConnectedProjectId != this.ConnectedProjectId ||
                this._projectAttrSource.WorkArea != this.WorkArea)
            {
                this.SourceWasChanged = true;
            }            
            this._projectAttrSource.ConnectedProjectName = this.ConnectedProjectName;
            this._projectAttrSource.ConnectedProjectId = this.ConnectedProjectId;
            this._projectAttrSource.WorkArea = this.WorkArea;
            // The matching list entry is renamed only when it is a ProjectAttributesSourceVM; that
            // wrapper also raises the change for bound lists.
            if (this._projectAttrSource.Name != this.Name)
            {
                this._projectAttrSource.Name = this.Name;
                //Also rename the source edited
                if (this._editedSourceItem is ProjectAttributesSourceVM)
                {
                    (this._editedSourceItem as ProjectAttributesSourceVM).Name = this.Name;
                }
            }            
        }

        public bool SourceWasChanged
        {
            get;
            set;
        }
        /// <summary>
        /// Requires a name plus at least one link. Example: name "X" with no links gives false;
        /// name "X" with only a work area gives true.
        /// </summary>
        public bool IsValidSource
        {
            get
            {
                return !string.IsNullOrEmpty(Name) && (!string.IsNullOrEmpty(ConnectedProjectId) || this.WorkArea != null);
            }
        }
        public bool OkEnabled
        {
            get
            {
                return this.IsValidSource;
            }
        }
        /// <summary>
        /// The setter raises both AttributesAreLoading and AttributesAreReady, because
        /// AttributesAreReady is derived from it.
        /// </summary>
        bool _attributesAreLoading;
        public bool AttributesAreLoading
        {
            get
            {
                return this._attributesAreLoading;
            }
            set
            {
                if (this._attributesAreLoading == value)
                {
                    return;
                }
                this._attributesAreLoading = value;
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => AttributesAreLoading));
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => AttributesAreReady));
            }
        }
        public bool AttributesAreReady
        {
            get
            {
                return !AttributesAreLoading;
            }
        }

        /// <summary>
        /// Clears the preview and reads attributes through a temporary source that holds only the
        /// current links. A Connect-only link is read on a background task. A work area, alone or
        /// with a Connect project, is read synchronously on the calling thread.
        /// </summary>
        private void PopulateAttributes()
        {
            this.AtttributesWithValues.Clear();
            var attrReader = new ProjectAttrReader(new ProjectAttributesSource
            {
                ConnectedProjectId = this.ConnectedProjectId,
                WorkArea = this.WorkArea
            });
            if(!string.IsNullOrEmpty(this.ConnectedProjectId) && this.WorkArea == null)
            {
                this.AttributesAreLoading = true;
                System.Threading.Tasks.Task<IEnumerable<IAttribute>> backgroundRead = System.Threading.Tasks.Task.Factory.StartNew(() =>
                {
                    return attrReader.Attributes;
                });
                backgroundRead.ContinueWith(t =>
                {
                    // The ObservableCollection is bound to the view, so items are added on the
                    // window's dispatcher thread. If the background read failed, t.Result rethrows
                    // inside this continuation before AttributesAreLoading is reset.
                    this.ProjectAttrSourceWindow.Dispatcher.Invoke(new Action(() =>
                        {
                            foreach (var attr in t.Result)
                            {
                                this.AtttributesWithValues.Add(new AttributeWithValue(attr));
                            }
                            this.AttributesAreLoading = false;
                        }));
                });
            }
            else
            {
                foreach (var attr in attrReader.Attributes)
                {
                    this.AtttributesWithValues.Add(new AttributeWithValue(attr));
                }
            }            
        }
        /// <summary>
        /// The view binds to this collection; each item wraps one attribute read for the current
        /// links.
        /// </summary>
        public ObservableCollection<AttributeWithValue> AtttributesWithValues
        {
            get;
            set;
        }
        #endregion

        /// <summary>
        /// Assigned by the window's ProjectAttrSourceEditorViewModel setter and needed by both
        /// browse commands and the background read.
        /// </summary>
        public ProjectAttrSourceWindow ProjectAttrSourceWindow
        {
            get;
            set;
        }
    }
}
