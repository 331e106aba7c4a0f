/*
 * Builds a lazily loading tree over the project share for a browser dialog. ProjectShareVM starts
 * fetching the project's share root on a background task as soon as it is constructed. Reading
 * Root first returns a single loading placeholder, then swaps in a root folder node when the fetch
 * completes. Each folder node shows a loading placeholder and starts UpdateContent, which fetches
 * subfolders (and files when ForFileSelection is set) on background tasks and then replaces its
 * children. ForFileSelection and CanSelectRoot decide what can be chosen: files in file mode,
 * folders otherwise.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using DataProject = PwdiProject.Project;
using DataFolder = PwdiProject.Folder;
using DataFile = PwdiProject.File;
using MessageBox = System.Windows.MessageBox;

namespace PwdiProjectPresentation.Browsers
{
    /// <summary>
    /// Base node, used on its own for placeholder and error rows. These have no children and stay
    /// unselectable.
    /// </summary>
    public class ProjectShareNodeVM : BaseTreeNodeVm
    {
        protected ProjectShareVM _model;

        public ProjectShareNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, NamedObject pi)
            : base(parent, pi)
        {
            _model = model;

            // Every node starts unselectable; the folder and file subclasses set the real value
            // afterwards in their own constructors.
            IsSelectable = false;
        }

        private bool _isSelectable;

        public bool IsSelectable
        {
            get { return _isSelectable; }
            set
            {
                if (_isSelectable == value)
                    return;

                _isSelectable = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelectable));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TextColor));
            }
        }

        private bool? _containsSelectable;

        /// <summary>
        /// A selectable node answers true at once. Otherwise each child is asked once and the
        /// answer is cached, so a folder reflects the children it had at first read. When Children
        /// is null, as on plain and file nodes, nothing is cached and the result is true.
        /// </summary>
        public bool ContainsSelectable
        {
            get
            {
                if (IsSelectable)
                    return true;

                if (_containsSelectable == null && Children != null)
                    _containsSelectable = Children.Any(c => ((ProjectShareNodeVM)c).ContainsSelectable);

                return _containsSelectable == null ? true : _containsSelectable.Value;
            }
        }

        public System.Windows.Media.Brush TextColor
        {
            // Gray only when neither the node nor anything below it can be chosen. Placeholder
            // rows stay black because ContainsSelectable returns true for them.
            get { return (!IsSelectable) && (!ContainsSelectable) ? System.Windows.Media.Brushes.Gray : System.Windows.Media.Brushes.Black; }
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            // Leaf by default; ContainsSelectable treats a null here as having nothing to cache.
            get { return null; }
        }
    }

    public class ProjectShareFolderNodeVM : ProjectShareNodeVM
    {
        private PwdiProjectPresentation.ProjectShare.Folder Folder { get { return Object as PwdiProjectPresentation.ProjectShare.Folder; } }

        /// <summary>
        /// Current children. This starts as one loading placeholder and is replaced as a whole by
        /// UpdateContent.
        /// </summary>
        private List<ProjectShareNodeVM> _content = new List<ProjectShareNodeVM>();
        /// <summary>
        /// Refilled from _content on every read of Children; the same instance is returned each
        /// time.
        /// </summary>
        private ObservableCollection<BaseTreeNodeVm> _observableContent = new ObservableCollection<BaseTreeNodeVm>();
        private Task<IEnumerable<PwdiProjectPresentation.ProjectShare.Folder>> _obtainFolders;
        private Task<IEnumerable<PwdiProjectPresentation.ProjectShare.File>> _obtainFiles;

        /// <summary>
        /// Set while a refresh runs. Further UpdateContent calls are ignored until the background
        /// task clears it.
        /// </summary>
        private bool _updating;

        public ProjectShareFolderNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, PwdiProjectPresentation.ProjectShare.Folder folder)
            : base(model, parent, folder)
        {
            Image = "/PwdiProjectPresentation;component/Images/folder.png";

            // The placeholder is shown until the first load completes. IsExpanded treats a sole
            // child whose object is not a ProjectShareObject as this unloaded state.
            _content.Add(new ProjectShareNodeVM(_model, this, new NamedObject() {Name = LocalizedStrings.ProjectShareFolderNodeVM_ProjectShareFolderNodeVM_Loading___}));
            UpdateContent();  // async

            CreateFolderCmd = new RelayCommand(CreateFolderCmdCanExecute, CreateFolderCmdExecute);
            RenameFolderCmd = new RelayCommand(RenameFolderCmdCanExecute, RenameFolderCmdExecute);

            // Folders are selectable only when not choosing files. The root (no parent)
            // additionally requires CanSelectRoot.
            IsSelectable = !model.ForFileSelection;
            if (parent == null && !model.CanSelectRoot)
                IsSelectable = false;
        }

        public RelayCommand CreateFolderCmd { get; set; }

        public RelayCommand RenameFolderCmd { get; set; }

        /// <summary>
        /// Validates the name of the folder. Shows a warning and returns false if the name contains the illegal characters
        /// </summary>
        private bool ValidateFolderName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;

            // Any of these characters rejects the name with an error box; an empty name is
            // rejected silently above.
            if (name.LastIndexOfAny(new[] { '\\', '/', ':', '*', '?', '"', '<', '>', '|', }) != -1)
            {
                Ump.Provider.MsgBox(LocalizedStrings.PSFolderNameCannotContainChars, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }

            return true;
        }

        public void CreateFolderCmdExecute(object parameter)
        {
            var folder = new NamedObject()
            {
                Name = "New Folder",
            };
            // Picks the first free default name: "New Folder", then "New Folder (2)", "New Folder
            // (3)" and so on. It stops trying after "New Folder (1000)" even if that name is
            // taken.
            int n = 1;
            while (Children.Any(cf => cf.Name == folder.Name) && n < 1000)
                folder.Name = string.Format("New Folder ({0})", (n = n + 1));

            var wnd = new Editors.RenameWindow() 
            {
                ShowDescription = false,
                Title = LocalizedStrings.ProjectShareFolderNodeVM_CreateFolderCmdExecute_Create_Folder,
                DataContext = folder,
                ValidateName = ValidateFolderName,
            };

            var result = wnd.ShowDialog();
            // Only a true dialog result creates the folder. On success the children are reloaded
            // and the new folder is selected if it is selectable, unless a refresh is already
            // running, in which case the reload is skipped.
            if (result.GetValueOrDefault() && result.HasValue)
            {
                var newFolder = Folder.CreateFolder(folder.Name, folder.Description);
                if (newFolder == null)
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectShareFolderNodeVM_CreateFolderCmdExecute_Failed_to_create_the_new_folder_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                else
                    UpdateContent(newFolder);
            }
        }

        public bool CreateFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void RenameFolderCmdExecute(object parameter)
        {
            var folder = new NamedObject()
            {
                Name = Folder.Name,
                Description = Folder.Description,
            };

            var wnd = new Editors.RenameWindow() 
            {
                ShowDescription = false,
                Title = LocalizedStrings.ProjectShareFolderNodeVM_RenameFolderCmdExecute_Rename_Folder,
                DataContext = folder,
                ValidateName = ValidateFolderName,
            };

            var result = wnd.ShowDialog();
            // The share rename runs first. The node's Name and the wrapped folder's Name change
            // only if that call returns true.
            if (result.GetValueOrDefault() && result.HasValue && Folder.Rename(folder.Name, folder.Description))
            {
                Name = folder.Name;
                Folder.Name = Name;
            }
        }

        public bool RenameFolderCmdCanExecute(object parameter)
        {
            // The root node (no parent) cannot be renamed.
            return _parent != null;
        }

        internal void UpdateContent(NamedObject objectToSelect = null)
        {
            if (_updating)  // no recursive updates
                return;
            _updating = true;

            // Folders, and files in file mode, are fetched in parallel. The third task blocks on
            // their Result values.
            _obtainFolders = Task.Factory.StartNew(() => Folder.Folders);
            if (_model.ForFileSelection)
                _obtainFiles = Task.Factory.StartNew(() => Folder.Files);

            Task.Factory.StartNew(() =>
                              {
                                  var content = new List<ProjectShareNodeVM>();

                                  try
                                  {
                                      content.AddRange(from f in _obtainFolders.Result
                                                       orderby f.Name
                                                       select new ProjectShareFolderNodeVM(_model, this, f) { Name = f.Name });
                                        
                                      if (_model.ForFileSelection) 
                                          content.AddRange(from f in _obtainFiles.Result
                                                           orderby f.Name
                                                           select new ProjectShareFileNodeVM(_model, this, f) { Name = f.Name });
                                  }
                                  catch
                                  {
                                      // A failure in either fetch appends one error row with no
                                      // parent. If only the file fetch fails, the folders already
                                      // added stay.
                                      content.Add(new ProjectShareNodeVM(_model, null, new NamedObject() { Name = LocalizedStrings.FailedToObtainContent, }));
                                  }

                                  if (objectToSelect != null)
                                  {
                                      // Matches by Id. When the match is selectable, this node is
                                      // expanded if needed and the match is selected.
                                      var toSelect = content.FirstOrDefault(c => c.Object.Id == objectToSelect.Id);
                                      if (toSelect != null && toSelect.IsSelectable)
                                      {
                                          if (!IsExpanded)
                                              IsExpanded = true;
                                          toSelect.IsSelected = true;
                                      }
                                  }

                                  // Swaps in the new list, then raises Children so the tree
                                  // rereads it. _updating is cleared last, so a call arriving
                                  // meanwhile is dropped, not queued.
                                  _content = content;
                                  OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                                  _updating = false;
                              });
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                _observableContent.Clear();
                _content.ForEach(n => _observableContent.Add(n));
                return _observableContent;
            }
        }

        public override bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                if (value == _isExpanded)
                    return;

                _isExpanded = value;
                // A reload runs on expansion only while the sole child is not a
                // ProjectShareObject. A loaded folder keeps its children, and an empty one (Count
                // 0) is not reloaded.
                if (_isExpanded && _content.Count == 1 && !(_content[0].Object is ProjectShareObject))
                    UpdateContent();

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsExpanded));
            }
        }
    }


    public class ProjectShareFileNodeVM : ProjectShareNodeVM
    {
        public ProjectShareFileNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, PwdiProjectPresentation.ProjectShare.File file)
            : base(model, parent, file)
        {
            Image = "/PwdiProjectPresentation;component/Images/attachment.png";
            // File nodes are selectable only in file mode.
            IsSelectable = model.ForFileSelection;
        }
    }

    /// <summary>
    /// Node constructors read ForFileSelection and CanSelectRoot, so a caller has to set both
    /// before Root is first read.
    /// </summary>
    public class ProjectShareVM : PropertyObservable
    {
        private Task<PwdiProjectPresentation.ProjectShare.Folder> _obtainRoot;
        private DataProject _project;

        public ProjectShareVM(DataProject project)
        {
            _project = project;

            CreateLoadingTasks();
        }

        private void CreateLoadingTasks()
        {
            // Uses the project's connect id and name. Root reports a null result.
            _obtainRoot = Task.Factory.StartNew(() => ConnectClient.ConnectClient.Instance.GetProjectRoot(_project.ConnectProjectId, _project.ConnectProjectName));
        }

        public string Title { get; set; }

        public bool ForFileSelection { get; set; }

        private ProjectShareNodeVM _selectedNode;

        public ProjectShareNodeVM SelectedNode
        {
            set
            {
                _selectedNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedNode));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSelect));
            }
            get { return _selectedNode; }
        }

        public bool CanSelect { get { return SelectedNode != null && SelectedNode.IsSelectable; } }

        public bool CanSelectRoot { get; set; }

        private ObservableCollection<BaseTreeNodeVm> _content;

        public ObservableCollection<BaseTreeNodeVm> Root
        {
            get
            {
                if (_content == null)
                {
                    _content = new ObservableCollection<BaseTreeNodeVm>();
                    _content.Add(new ProjectShareNodeVM(this, null, new NamedObject() { Name = LocalizedStrings.ProjectShareVM_Root_Loading___ }));

                    // When the fetch completes, a new collection holding the selected root folder
                    // replaces the placeholder and Root is raised. On a null result the
                    // placeholder stays and an error box is shown.
                    _obtainRoot.ContinueWith(t =>
                                                 {
                                                     _content = new ObservableCollection<BaseTreeNodeVm>();
                                                     if (t.Result != null)
                                                     {
                                                         var root = new ProjectShareFolderNodeVM(this, null, t.Result) { IsSelected = true };
                                                         // The root's constructor already started a load, so
                                                         // this call is ignored while that load is still
                                                         // running.
                                                         root.UpdateContent();  // async
                                                         _content.Add(root);
                                                         
                                                         OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Root));
                                                     }
                                                     else
                                                        Ump.Provider.MsgBox(LocalizedStrings.ProjectShareVM_Root_Failed_to_obtain_project_share_folder_for_the_project_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                                                 });
                }
                return _content;
            }
        }
    }
}
