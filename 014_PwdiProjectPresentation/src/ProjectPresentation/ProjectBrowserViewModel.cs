using DmsApi.Browse;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Detailes;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Models;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.Properties;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using SolriLia;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using DmsApi.Dialogs;
using DmsApi;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Passes itself to the node view models as their IProjectHolder, so nodes reach the parameter
    /// provider, the link service and this browser through this instance.
    /// </summary>
    public class ProjectBrowserViewModel : PropertyObservable, IProjectHolder
    {
        #region Fields
        /// <summary>
        /// Set only in the constructor and never null afterwards by this class; every open, close,
        /// load and feature-tracking call goes through it, and its CurrentProject is what
        /// ProjectDocument returns.
        /// </summary>
        private ProjectDocumentManager _pdm;
        /// <summary>
        /// The same lock object guards AddNotification and is registered with WPF through
        /// EnableCollectionSynchronization, so the binding engine and background writers take the
        /// same lock on Notifications.
        /// </summary>
        private readonly object _notificationsLock = new object();
        private readonly IParameterProvider _paramProvider;
        private readonly ILinkService _linkReloader;
        /// <summary>
        /// Created on the first read of ProjectSources and kept for the life of the view model.
        /// </summary>
        private ObservableCollection<ProjectSourceVm> _projectSources;
        /// <summary>
        /// Written only through SelectedProjectNode, whose setter clears the old node's IsSelected
        /// flag and refreshes DeleteCmd.
        /// </summary>
        private BaseTreeNodeWithCommandsVm _selectedProjectNode = null;
        /// <summary>
        /// Cleared directly, without a change notification, by RaiseProjectChanged.
        /// </summary>
        private NamedObject _selectedProjectItem = null;
        /// <summary>
        /// Cached tree root. Null means ProjectRoot rebuilds it from the current project on the
        /// next read, and RaiseProjectChanged sets it back to null after every project change.
        /// </summary>
        private List<ProjectNodeViewModel> _nodes;
        private bool _isPopupOpened = false;
        /// <summary>
        /// Backing field of CommandIsInProgress. IsEnabled returns its negation, so the view is
        /// disabled while a command scope is active.
        /// </summary>
        private bool _commandtIsInProgress = false;
        #endregion
        #region Properties
        public ObservableCollection<ProjectSourceVm> ProjectSources
        {
            get
            {
                // Each source's NewProjectCmd passes a fixed SourceType to NewCmdExecute, so
                // creating from this list skips the source selection dialog that the toolbar New
                // command can show.
                return _projectSources ?? (_projectSources = new ObservableCollection<ProjectSourceVm>()
                {
                    new ProjectSourceVm()
                    {
                        SrcName = LocalizedStrings.SelectSourceVM_SelectSourceVM_CONNECT,
                        SrcImage = @"/PwdiProjectPresentation;component/Images/ProjectShare16.png",
                        SrcTooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_Share__Technology_Preview_,
                        NewProjectCmd = new RelayCommand(NewCmdCanExecute, (o) => NewCmdExecute(SourceType.Connect)),                        
                    },
                    new ProjectSourceVm()
                    {
                        SrcName = LocalizedStrings.SelectSourceVM_SelectSourceVM_ProjectWise,
                        SrcImage = @"/PwdiProjectPresentation;component/Images/pwdi_16_low.png",
                        SrcTooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_datasource,
                        NewProjectCmd = new RelayCommand(NewCmdCanExecute, (o) => NewCmdExecute(SourceType.ProjectWise)),
                    },
                });
            }
        }

        /// <summary>
        /// Static, so it is shared by every instance, and each construction overwrites it with the
        /// handle passed in.
        /// </summary>
        private static IntPtr _mainWindow = IntPtr.Zero;
        public static IntPtr MainWindow
        {
            get
            {
                // A zero handle means none was supplied, so the getter falls back to the process's
                // main window handle each time it is read.
                if (_mainWindow != IntPtr.Zero)
                    return _mainWindow;
                return Process.GetCurrentProcess().MainWindowHandle;
            }
            // Private, so only the constructor assigns it.
            private set { _mainWindow = value; }
        }

        public RecentListViewModel RecentListViewModel { get; set; } = null;

        /// <summary>
        /// Pass-through to the manager. Opening or loading a project whose id is not an odmaid,
        /// that is a share-hosted project, is refused with an error while this is false.
        /// </summary>
        public bool ProjectCanBeHostedOnShare
        {
            get { return _pdm.ProjectCanBeHostedOnShare; }
            set { _pdm.ProjectCanBeHostedOnShare = value; }
        }

        /// <summary>
        /// Null when no project is open. CloseCmd, ReloadCmd and DownloadAllCmd enable themselves
        /// from this value.
        /// </summary>
        public ProjectDocument ProjectDocument
        {
            get
            {
                return _pdm.CurrentProject;
            }
        }

        /// <summary>
        /// Runs after any project change, including every PropertyChanged from the manager, so it
        /// can run twice after one open. It clears the manager's AlreadyForceUpdated flag. It nulls
        /// the node cache so ProjectRoot rebuilds from the new document, and drops the selected
        /// item. Then it notifies ProjectDocument and ProjectRoot and re-evaluates the three
        /// commands whose CanExecute checks for an open project.
        /// </summary>
        public void RaiseProjectChanged()
        {
            _pdm.AlreadyForceUpdated = false;
            _nodes = null;
            _selectedProjectItem = null;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectDocument));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectRoot));
            CloseCmd.RaiseCanExecuteChanged();
            ReloadCmd.RaiseCanExecuteChanged();
            DownloadAllCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Sets the selection to null and back so bindings see a change even when the same instance
        /// is reselected. If the updated object has the selected item's Id, it replaces the
        /// selection: with selection Id 5, an object with Id 5 becomes the new selection, while one
        /// with Id 7 leaves the old item reselected.
        /// </summary>
        public void RaiseCurrentObjectUpdated(NamedObject obj)
        {
            var sel = SelectedProjectItem;
            SelectedProjectItem = null;
            if (sel != null && obj != null && obj.Id == sel.Id)
                sel = obj;
            SelectedProjectItem = sel;
            DeleteCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// DeleteCmd is re-evaluated on every assignment because its availability comes from the
        /// selected node's context menu.
        /// </summary>
        public BaseTreeNodeWithCommandsVm SelectedProjectNode { get { return _selectedProjectNode; } set
            {
                // Only clearing the selection resets the old node's IsSelected flag; moving to
                // another node leaves the old node's flag to the tree control.
                if (_selectedProjectNode != null && value == null)
                {
                    _selectedProjectNode.IsSelected = false;
                }

                _selectedProjectNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedProjectNode));
                DeleteCmd.RaiseCanExecuteChanged();
            }
        }
        public NamedObject SelectedProjectItem
        {
            get { return _selectedProjectItem; }
            set
            {
                _selectedProjectItem = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedProjectItem));
            }
        }

        /// <summary>
        /// A one-element list holding the expanded project root node, built lazily and reused until
        /// RaiseProjectChanged clears the cache. It stays null while no project is open, and
        /// GetNodeVm and UpdateCommandsAvailability call First on it.
        /// </summary>
        public List<ProjectNodeViewModel> ProjectRoot
        {
            get
            {
                if (_nodes == null && ProjectDocument != null)
                {
                    _nodes = new List<ProjectNodeViewModel>() 
                    { 
                        new ProjectNodeViewModel(null, ProjectDocument.Project, this)
                        {
                            IsExpanded = true 
                        }
                    };
                }
                return _nodes;
            }
        }
        public bool IsPopupOpened
        {
            get
            {
                return _isPopupOpened;
            }
            set
            {
                // Returns early on an unchanged value so no redundant PropertyChanged is raised.
                if (_isPopupOpened == value)
                    return;

                _isPopupOpened = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPopupOpened));
            }
        }
        public bool CommandIsInProgress
        {
            get
            {
                return _commandtIsInProgress;
            }
            set
            {
                // The unchanged-value guard also suppresses the paired IsEnabled notification.
                if (_commandtIsInProgress == value)
                    return;

                _commandtIsInProgress = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CommandIsInProgress));
                // IsEnabled has no setter of its own and is derived from this flag, so it is
                // announced here as well.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsEnabled));
            }
        }

        /// <summary>
        /// Bound by the view to grey out controls while a command scope sets CommandIsInProgress.
        /// </summary>
        public bool IsEnabled
        {
             get
             {
                 return !_commandtIsInProgress;
             }
        }
        #region Toolbar commands

        public RelayCommand OpenCmd { get; set; }
        public RelayCommand CloseCmd { get; set; }
        public RelayCommand NewCmd { get; set; }
        public RelayCommand ReloadCmd { get; set; }
        public RelayCommand DeleteCmd { get; set; }
        public RelayCommand DownloadAllCmd { get; set; }
        public RelayCommand ClearIssuesCmd { get; set; }
        #endregion

        public ProjectDocumentManager ProjectDocManager { get { return _pdm; } 
            private set { _pdm = value; }
        }
        #endregion

        #region PublicMethods

        /// <summary>
        /// Commands are created before the manager subscription because RaiseProjectChanged, which
        /// the subscription can trigger, calls RaiseCanExecuteChanged on CloseCmd, ReloadCmd and
        /// DownloadAllCmd.
        /// </summary>
        public ProjectBrowserViewModel(ProjectDocumentManager pdm, IParameterProvider paramProvider, ILinkService linkReloader, IntPtr mainWindow)
        {
            // Instanciate commands
            OpenCmd = new RelayCommand(OpenCmdCanExecute, OpenCmdExecute);
            CloseCmd = new RelayCommand(CloseCmdCanExecute, CloseCmdExecute);

            NewCmd = new RelayCommand(NewCmdCanExecute, NewCmdExecute);
            ReloadCmd = new RelayCommand(ReloadCmdCanExecute, ReloadCmdExecute);
            
            DeleteCmd = new RelayCommand(DeleteCmdCanExecute, DeleteCmdExecute);

            DownloadAllCmd = new RelayCommand(DownloadAllCmdCanExecute, DownloadAllCmdExecute);
            ClearIssuesCmd = new RelayCommand(ClearIssuesCmdCanExecute, ClearIssuesCmdExecute);
            
            // The recent list reads the setting through a delegate, so an empty collection is
            // created first to keep it from receiving null.
            if (Settings.Default.RecentProjects == null)
            {
                Settings.Default.RecentProjects = new StringCollection();
            }

            // The lambda reads Settings.Default.RecentProjects on every call, so a collection
            // assigned to the setting later is still picked up.
            RecentListViewModel = new RecentListViewModel(this, () => Settings.Default.RecentProjects); ;

            // Recompute the view whenever the referenced project document changes.
            _pdm = pdm;
            // Every property change on the manager, whichever property it names, refreshes the
            // whole project view.
            _pdm.PropertyChanged += (s, e) => { RaiseProjectChanged(); };

            // Initialise the notifications collection that hold the errors to be shown in the popup in the status bar.
            Notifications = new ObservableCollection<NotifyItem>();
            // After this call WPF locks _notificationsLock whenever it reads Notifications, which
            // lets AddNotification run off the UI thread.
            BindingOperations.EnableCollectionSynchronization(Notifications, _notificationsLock);

            _linkReloader = linkReloader;
            _paramProvider = paramProvider;

            // Overwrites the static handle shared by all instances.
            MainWindow = mainWindow;
        }

        /// <summary>
        /// Asks for a source, then opens one project. For ProjectWise it shows a read-only,
        /// single-selection document picker filtered to project files and starting in the last used
        /// folder, if one is known. For Connect it refuses when share hosting is off, otherwise
        /// lets the user pick a Connect project and opens it by its id. Any other result of the
        /// source dialog does nothing. The early return still disposes both scopes.
        /// </summary>
        public void OpenCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            {
                using (var l = new ScopesLogger())
                {
                    var src = SelectSource.SelectSourceDlg(this);
                    if (src == SourceType.ProjectWise)
                    {
                        // Folder is left null when the manager holds no last-used project folder
                        // id.
                        var selectPrjDlg = new SelectDocumentDialog(PwdiProjectPresentationDms.Dms.Provider)
                        {
                            MultipleSelection = false,
                            AllowLocal = false,
                            AllowDSSwitch = true,
                            Filter = "*.PwdiProj |*.PwdiProj||",
                            ReadOnly = true,
                            Folder = _pdm.LastUsedProjectFolderOdmaId == null
                                ? null
                                : new DmsApi.Folder(_pdm.LastUsedProjectFolderOdmaId, PwdiProjectPresentationDms.Dms.Provider),
                        };

                        if (selectPrjDlg.ShowDialog() == DmsDialogResult.OK)
                        {
                            // Multiple selection is off, so the first selected id is the only one.
                            OpenProject(selectPrjDlg.SelectedOdmaids.First());
                        }
                    }
                    if (src == SourceType.Connect)
                    {
                        if (ProjectCanBeHostedOnShare == false)
                        {
                            Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                            return;
                        }
                        // Filled through the ref parameters only when ChooseProject returns true.
                        // Otherwise the empty values are never used.
                        string connectProjectId = "";
                        string connectProjectName = "";

                        if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.ProjectBrowserViewModel_OpenCmdExecute_Select_Project, 0, ref connectProjectId, ref connectProjectName))
                        {
                            OpenProject(connectProjectId);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same share-hosting gate and feature tracking as OpenProject, but returns the
        /// document loaded by the manager. It does not touch the selection or raise a project
        /// change, and it returns null when the gate refuses the id.
        /// </summary>
        public ProjectDocument LoadProject(string odmaid, RecentListViewModel recentList = null)
        {
            // An id that is not an odmaid is treated as a share project. With hosting disabled it
            // is refused before any tracking or loading happens.
            if (!OdmaidExctenstions.IsOdmaid(odmaid) && ProjectCanBeHostedOnShare == false)
            {
                Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                return null;
            }

            // ProjectWise loads are tracked together with the document id. Share loads are tracked
            // without an id.
            if (OdmaidExctenstions.IsOdmaid(odmaid))
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectPW, odmaid);
            else
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectShare);
            return _pdm.LoadProject(odmaid, recentList, false);
        }
        
        /// <summary>
        /// Opens through the manager with this browser's recent list and raises a project change
        /// only when the manager reports success. The selection is cleared first, so a failed open
        /// leaves nothing selected.
        /// </summary>
        public void OpenProject(string odmaid)
        {
            if (!OdmaidExctenstions.IsOdmaid(odmaid) && ProjectCanBeHostedOnShare == false)
            {
                Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                return;
            }

            if (OdmaidExctenstions.IsOdmaid(odmaid))
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectPW, odmaid);
            else
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectShare);
            SelectedProjectItem = null;
            if (_pdm.OpenProject(odmaid, this.RecentListViewModel, false))            
                RaiseProjectChanged();            
        }

        public bool OpenCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Does nothing when no project is open. Otherwise it closes through the manager and
        /// refreshes the bound state.
        /// </summary>
        public void CloseCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            {
                using (new ScopesLogger())
                {
                    if (_pdm.CurrentProject != null)
                    {
                        _pdm.CloseCurrentProject();
                        RaiseProjectChanged();
                    }
                }
            }
        }

        public bool CloseCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        #region IMPLEMENTATIONS OF CreateIfNotExist
        /// <summary>
        /// Returns the first folder with the given role when one exists, and then the name argument
        /// is ignored, so an existing folder keeps its own name. Otherwise it creates a folder with
        /// that name and role, links it to the project and adds it to the project.
        /// </summary>
        public ProjectFolder CreateIfNotExist(PwdiProject.Project project, FolderRole role, string name)
        {
            var folder = project.Folders.FirstOrDefault(f => f.FolderRole == role);
            if (folder != null)
                return folder;

            folder = new ProjectFolder()
            {
                Name = name,
                FolderRole = role,
                Project = project,
            };
            project.Add(folder);

            return folder;
        }
        #endregion

        /// <summary>
        /// Writes the template to projectPath and loads a new Project from that file, so every
        /// later change applies to the new instance. Share-mapped folders are dropped when the
        /// target share project differs from the template's. With copyStandards, the PW standards
        /// folders in the project's datasource are copied and re-pointed. If a copy fails, it shows
        /// an error, deletes the new document when its id is an odmaid and returns null, which
        /// NewCmdExecute treats as an abort.
        /// </summary>
        private PwdiProject.Project CreateProjectByTemplate(string projectPath, string projectDocId, PwdiProject.Project template, bool copyStandards, 
                DmsApi.Folder projectFolder, string shareProjectId)
        {
            template.SaveAs(projectPath);
            var projStd = new PwdiProject.Project(projectPath);
            projStd.Load();
            // The comparison ignores case, so template id "AB" and target "ab" count as the same
            // project and the share folders are kept. Two null ids also count as equal.
            if (!string.Equals(shareProjectId, projStd.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
            {
                // The query is copied to a list because the loop removes folders from the
                // collection it reads.
                foreach (var pf in projStd.Folders.Where(f => f.IsProjectShareMapped).ToList())
                {
                    var folders = new List<ProjectFolder>();
                    var items = new List<ProjectItem>();
                    // Collects all descendant folders and items of the share-mapped folder. The
                    // items, then each folder's own items and the folder, and finally the top
                    // folder itself are removed from the project.
                    pf.CollectChildren(folders, items);
                    foreach (var it in items)
                        projStd.Remove(it);
                    foreach (var fl in folders)
                    {
                        foreach (var it in fl.Items)
                        {
                            projStd.Remove(it);
                        }
                        projStd.Remove(fl);
                    }
                    projStd.Remove(pf);
                }
            }

            // Without a standards copy the loaded project is returned as is, still pointing at the
            // template's standards folders.
            if (!copyStandards)
                return projStd;

            /* copy pw mapped folders */
            var pwFolders = projStd.Folders.Where(f => f.FolderRole == FolderRole.StandardsFolder && f.IsPwMapped && f.MappedRepositoryFolder.RepositoryId.GetDatasource() == projectDocId.GetDatasource()).ToList();
            foreach (var f in pwFolders)
            {
                string newFolder;
                try
                {
                    // Copies the repository folder into the new project's folder. An empty result
                    // is handled like a thrown exception: message, removal of the created
                    // document, null result.
                    newFolder = PwdiProjectPresentationDms.Dms.Provider.Folder.CopyFolder(f.MappedRepositoryFolder.RepositoryId, projectFolder.OdmaId);
                    if (string.IsNullOrEmpty(newFolder))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        if (projectDocId.IsOdmaid())
                            PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                        return null;
                    }

                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    if (projectDocId.IsOdmaid())
                        PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                    return null;
                }
                // copy connect project id
                var pwSessionId = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(f.MappedRepositoryFolder.RepositoryId);
                // Guid.Empty means the source folder has no connected project, so nothing is set
                // on the copy.
                if (pwSessionId != Guid.Empty)
                    PwdiProjectPresentationDms.Dms.Provider.Folder.SetConnectedProject(newFolder, pwSessionId);
                // replace all children paths/ids to be pointing to new folder
                var oldFolderPath = f.MappedRepositoryFolder.RepositoryPath;
                var newFolderPath = PwdiProjectPresentationDms.Dms.Provider.Folder.GetMoniker(newFolder);
                // The mapped folder is switched to the copy's id and moniker before its children
                // are remapped by path prefix.
                f.MappedRepositoryFolder.RepositoryId = newFolder;
                f.MappedRepositoryFolder.RepositoryPath = newFolderPath;
                var folders = new List<ProjectFolder>();
                var items = new List<ProjectItem>();
                f.CollectChildren(folders, items);
                foreach (var fld in folders.Where(df => df.IsPwMapped))
                {
                    var oldFldPath = fld.MappedRepositoryFolder.RepositoryPath;
                    // String.Replace swaps the old folder moniker inside the child's path. For
                    // example, with old "X\Std" and new "Y\Std", "X\Std\Cells" becomes
                    // "Y\Std\Cells".
                    var newFldPath = oldFldPath.Replace(oldFolderPath, newFolderPath);
                    var newFldOdmaid = PwdiProjectPresentationDms.Dms.Provider.OdmaidFromFolderMoniker(newFldPath);
                    // A child is updated only when the rewritten moniker resolves to an odmaid.
                    // Otherwise it keeps its old path and id.
                    if (!string.IsNullOrEmpty(newFldOdmaid))
                    {
                        fld.MappedRepositoryFolder.RepositoryPath = newFldPath;
                        fld.MappedRepositoryFolder.RepositoryId = newFldOdmaid;
                    }
                }
                // Documents are remapped the same way through the document moniker lookup, and a
                // document that doesn't resolve keeps its old reference.
                foreach (var docItem in items.Where(i => i.IsPwMapped))
                {
                    var oldDocPath = docItem.Document.RepositoryPath;
                    var newDocPath = oldDocPath.Replace(oldFolderPath, newFolderPath);
                    var newDocOdmaid = PwdiProjectPresentationDms.Dms.Provider.OdmaidFromDocumentMoniker(newDocPath);
                    if (!string.IsNullOrEmpty(newDocOdmaid))
                    {
                        docItem.Document.RepositoryPath = newDocPath;
                        docItem.Document.RepositoryId = newDocOdmaid;
                    }
                }
            }
            return projStd;
        }

        /// <summary>
        /// Always makes sure a working folder exists, named "Work in progress" only when it is
        /// created here. When a document path is given, it adds one item for that file. The
        /// mapped-drive path is converted to a network path, which serves as both the repository id
        /// and the path, and the item is added both to the folder and to the project.
        /// </summary>
        private void InitialiseWorkInProgress(PwdiProject.Project project, string documentPath)
        {
            ProjectFolder wip = CreateIfNotExist(project, FolderRole.WorkingFolder, "Work in progress");

            // With no working document the folder stays empty.
            if (string.IsNullOrEmpty(documentPath))
                return;

            string fileName = Path.GetFileName(documentPath);
            string networkPath = documentPath.GetNetworkPathFromMappedDrivePath();

            var wipDesign = new ProjectItem
            {
                Name = fileName,
                Phase = Phase.PreliminaryDesign,
                Type = InformationType.Directive,
                Document = new RepositoryObjectRef
                {
                    Repository = new Repository
                    {
                        RepositoryType = RepositoryType.WorkingFolder,
                    },
                    RepositoryId = networkPath,
                    RepositoryPath = networkPath,
                    OriginalName = fileName
                }
            };

            wip.Add(wipDesign);
            project.Add(wipDesign);
        }
        
        /// <summary>
        /// Maps the project's standards folder either to a copy of pwFolder or to pwFolder itself.
        /// The copy goes into projectFolder, or into pwFolder when no project folder is given, and
        /// keeps the source's connected project. On a failed copy it shows an error, deletes the
        /// created document if its id is an odmaid and returns false, which stops NewCmdExecute.
        /// </summary>
        private bool InitialiseStandardsFolder(PwdiProject.Project project, string projectDocId, DmsApi.Folder pwFolder, bool copyStandards, DmsApi.Folder projectFolder)
        {
            DmsApi.Folder standards;
            if (copyStandards)
            {
                string copiedFolder;
                try
                {
                    copiedFolder = PwdiProjectPresentationDms.Dms.Provider.Folder.CopyFolder(pwFolder.OdmaId, projectFolder != null ? projectFolder.OdmaId : pwFolder.OdmaId);
                    if (string.IsNullOrEmpty(copiedFolder))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        if (projectDocId.IsOdmaid())
                            PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                        return false;
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    if (projectDocId.IsOdmaid())
                        PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                    return false;
                }

                standards = new DmsApi.Folder(copiedFolder, PwdiProjectPresentationDms.Dms.Provider);
                var pwSessionId = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(pwFolder.OdmaId);
                if (pwSessionId != Guid.Empty)
                    PwdiProjectPresentationDms.Dms.Provider.Folder.SetConnectedProject(copiedFolder, pwSessionId);

            }
            else
            {
                standards = pwFolder;
            }

            // The standards folder is reused if present, then mapped as a Primary repository
            // folder and filled from the repository through PopulateDmsItems.
            var pds = CreateIfNotExist(project, FolderRole.StandardsFolder, "Standards");
            pds.PopulateWithBoundContent = true;
            pds.MappedRepositoryFolder = new RepositoryObjectRef()
            {
                RepositoryId = standards.OdmaId,
                Repository = new Repository()
                {
                    RepositoryType = RepositoryType.Primary
                },
                RepositoryPath = standards.Moniker,
                OriginalName = standards.Name
            };
            project.PopulateDmsItems(pds);
            return true;
        }
        
        /// <summary>
        /// The parameter is read as a nullable SourceType. Connect makes the project share-based,
        /// and any other value, or null, makes it ProjectWise-based. A custom editor from
        /// ObservableCommand.Observer takes precedence. Otherwise a three-page wizard is built in
        /// which the properties and locations pages share one ProjectInfoVm, and it is shown
        /// modally.
        /// </summary>
        public void NewCmdExecuteWizardBased(object parameter)
        {
            using (new InCommandState(this))
            using (new ScopesLogger())
            {
                bool isShareBased = false;
                var sourceType = (SourceType?)parameter;
                if (sourceType.HasValue)
                    isShareBased = sourceType.Value == SourceType.Connect;

                var currentProjectInfoVM = new ProjectInfoVm()
                {
                    ProjBrowserVM = this,
                    IsPwBased = !isShareBased,
                    IsShareBased = isShareBased
                };

                var wizardWindow = ObservableCommand.Observer.GetCustomEditor(currentProjectInfoVM);

                if (wizardWindow == null)
                {
                    // The template page gets its own view model that wraps the shared project info
                    // and starts with no template chosen.
                    var currentTemplateVM = new ProjectTemplateInfoVm { ProjInfo = currentProjectInfoVM, IsNone = true };

                    wizardWindow = new GenericWizard
                    {
                        MsgProvider = Ump.Provider,
                        VM = new PWDIWizardVm()
                        {
                            WizTitle = LocalizedStrings.ProjWiz_WindowTitle,
                            WizPages = new List<WizPageVm>()
                            {
                                new WizPageVm()
                                {
                                    PageHeader = LocalizedStrings.ProjWiz_TemplatePageTitle,
                                    ContentControl = new ProjectWizard1Template(),
                                    PageContentVm = currentTemplateVM,
                                    PageActor = new ProjectWizard1TemplateActor(currentTemplateVM)
                                },
                                new WizPageVm()
                                {
                                    PageHeader = LocalizedStrings.ProjWiz_PropertiesPageTitle,
                                    ContentControl = new ProjectWizard2Props(),
                                    PageContentVm = currentProjectInfoVM,
                                    PageActor = new ProjectWizard2PropsActor(currentProjectInfoVM)
                                },
                                new WizPageVm()
                                {
                                    PageHeader = LocalizedStrings.ProjWiz_TemplatePageTitle,
                                    ContentControl = new ProjectWizard3Locations(),
                                    AllowFinish = true,
                                    PageContentVm = currentProjectInfoVM,
                                    PageActor = new ProjectWizard3LocationsActor(currentProjectInfoVM)
                                },

                            }

                        }
                    };

                }
                wizardWindow.ShowDialog();
            }
        }
        /// <summary>
        /// Creates a project end to end: it picks the source, lets the user choose a target, shows
        /// the creation dialog, creates the project document, builds the content, saves, pushes to
        /// the server and opens the result. Each failure shows a message and returns without
        /// opening anything. ProjectWise paths end in local save, server update and unlock, and
        /// Connect paths end in the Connect document's Create call.
        /// </summary>
        public void NewCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (new ScopesLogger())
            {
                var sourceType = (SourceType?)parameter;
                // A null parameter, or one equal to the enum's default value, makes the user
                // choose a source, and cancelling that dialog ends the command.
                if (!sourceType.HasValue || sourceType == default(SourceType))
                {
                    sourceType = SelectSource.SelectSourceDlg(this);
                    if (!sourceType.HasValue)
                        return;
                }

                var currentProjectInfoVM = new CreateProjectVm(this);
                if (sourceType == SourceType.ProjectWise)
                {
                    // The ProjectWise target folder is picked before the dialog opens, and a null
                    // folder means the user cancelled.
                    currentProjectInfoVM.BrowseProjectFolderCmdExecute(null);
                    if (currentProjectInfoVM.ProjectFolder == null)
                        return;

                }

                if (sourceType == SourceType.Connect)
                {
                    // The Connect project document is picked before the dialog opens, and a null
                    // document means the user cancelled.
                    currentProjectInfoVM.BrowseConnectProjectCmdExecute(null);
                    if (currentProjectInfoVM.ConnectProjectDocument == null)
                        return;
                }

                var dlg = new CreateProjectWindow(MainWindow)
                {
                    CreateProjectVm = currentProjectInfoVM
                };
                try
                {
                    // Any result other than true, including a null result, cancels creation.
                    if (dlg.ShowDialog() != true)
                        return;
                }
                catch (Exception ex)
                {
                    PwdiProjectPresentationDms.Dms.Provider.WriteError($"The exception on attepm to show the project creation dialog:{ex.Message}");
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                var vm = dlg.CreateProjectVm;

                var projectFilename = vm.ProjectFilename;
                // IndexOfAny returns -1 when no invalid character occurs. A name such as "a:b"
                // would be rejected here before anything is created.
                if (projectFilename.IndexOfAny(Path.GetInvalidFileNameChars()) > -1)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PSFileNameCannotContainChars,
                        LocalizedStrings.Failed_to_create_the_project_Title, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                string docId = null;
                string projectDocumentLocalPath = "";
                if (sourceType == SourceType.ProjectWise)
                {
                    // The filename is passed by ref and may be changed by the provider. An empty
                    // id means the document was not created.
                    docId = PwdiProjectPresentationDms.Dms.Provider.Document.Create(vm.ProjectFolder, vm.ProjectName, ref projectFilename, vm.Description);
                    if (string.IsNullOrEmpty(docId))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // The local copy path of the new document is where the project file is
                    // written.
                    projectDocumentLocalPath = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetFileName(docId);
                }

                if (sourceType == SourceType.Connect)
                {
                    try
                    {
                        // The Connect document supplies both the local file path and the id used
                        // for tracking, the project ids and the final open.
                        projectDocumentLocalPath = dlg.CreateProjectVm.ConnectProjectDocument.ApplicationFilePath;
                        docId = dlg.CreateProjectVm.ConnectProjectDocument.ID;
                    }
                    catch (Exception ex)
                    {
                        PwdiProjectPresentationDms.Dms.Provider.WriteError($"The exception on attepm to access project information:{ex.Message}");
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }

                // An odmaid id marks a ProjectWise project, both here for tracking and later when
                // choosing how to publish.
                if (docId.IsOdmaid())
                    ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateProjectPW, docId);
                else
                    ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateProjectShare);

                PwdiProject.Project project;
                try
                {
                    // With a template the content comes from CreateProjectByTemplate. Otherwise an
                    // empty project is created with fixed open and sync options and saved at once,
                    // so the file exists before more folders are added.
                    if (vm.Template != null)
                    {
                        project = CreateProjectByTemplate(projectDocumentLocalPath, docId, vm.Template.Project, vm.CreateCopyOfStandardsFolder,
                            vm.ProjectFolder, vm.ProjectWiseProjectID);
                        // Null means the standards copy failed and the message has already been
                        // shown.
                        if (project == null)
                            return;
                    }
                    else
                    {
                        project = new PwdiProject.Project(projectDocumentLocalPath)
                        {
                            UseCopyInsteadSymbolicLink = true,
                            UpdateProjectOnOpen = true,
                            SynchronizeFoldersonProjectOpen = false
                        };
                        project.Save();
                    }
                }
                catch (Exception ex)
                {
                    PwdiProjectPresentationDms.Dms.Provider.WriteError($"The exception on attepm to create projectwise share project:{ex.Message}");
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                project.Name = vm.ProjectName;
                project.Description = vm.Description;

                // Work in progress comes first, then optional standards, attribute sources and the
                // Connect project link, and the project is saved once after all of them.
                InitialiseWorkInProgress(project, vm.WorkingDocument);
                // The standards folder is set up only when the user chose a ProjectWise standards
                // folder. A failure there stops before the project is published or opened.
                if (vm.PwFolder != null && !InitialiseStandardsFolder(project, docId, vm.PwFolder, vm.CreateCopyOfStandardsFolder, vm.ProjectFolder))
                    return;

                project.CreateProjectAttributeSources();
                project.ConnectProjectId = vm.ProjectWiseProjectID;
                project.ConnectProjectName = vm.ProjectWiseProjectName;
                project.Save();

                if (docId.IsOdmaid())
                {
                    // The && chain stops at the first failing step: a failed local save skips the
                    // upload and the unlock, and any failure aborts before the open.
                    if (! (PwdiProjectPresentationDms.Dms.Provider.Document.SaveLocally(docId) &&
                        PwdiProjectPresentationDms.Dms.Provider.Document.UpdateServerCopy(docId) &&
                        PwdiProjectPresentationDms.Dms.Provider.Document.UnLock(docId, true)))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                }
                else
                {
                    try
                    {
                        // For share projects the Connect id and name are replaced with the chosen
                        // document's ID and Moniker and the project is saved again before Create
                        // is called.
                        project.ConnectProjectId = dlg.CreateProjectVm.ConnectProjectDocument.ID;
                        project.ConnectProjectName = dlg.CreateProjectVm.ConnectProjectDocument.Moniker;
                        project.Save();

                        var res = dlg.CreateProjectVm.ConnectProjectDocument.Create();
                        // Any status other than 200 OK aborts, and the status is shown through
                        // ErrorUtils.ToErrorDescription.
                        if (res != System.Net.HttpStatusCode.OK)
                        {
                            Ump.Provider.MsgBox(string.Concat(LocalizedStrings.Failed_to_create_the_project, "\n", ErrorUtils.ToErrorDescription(res)), LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        PwdiProjectPresentationDms.Dms.Provider.WriteError($"The exception on attepm to create projectwise share project:{ex.Message}");
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }

                // Opens the new project by its document id, which adds it to the recent list, and
                // refreshes the view on success.
                if (_pdm.OpenProject(docId, this.RecentListViewModel, false))
                    RaiseProjectChanged();
            }
        }

        public bool NewCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Reloads the document with true passed to Reload, re-syncs work-in-progress items and
        /// rebuilds the tree. It relies on CanExecute having ensured a project is open.
        /// </summary>
        public void ReloadCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (new ScopesLogger())
            {
                ProjectDocument.Reload(true);
                ProjectDocument.SyncWIPItems();
                RaiseProjectChanged();
            }
        }

        public bool ReloadCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        /// <summary>
        /// Delegates to the selected node's own Delete context-menu command and re-checks its
        /// CanExecute with the menu item's parameter, so the delete rules stay with the node type.
        /// </summary>
        public void DeleteCmdExecute(object parameter)
        {
            using (var l = new ScopesLogger())
            {
                var cm = SelectedProjectNode.ContextMenuItems.FirstOrDefault(mi => mi.ItemCommand != null && mi.ItemCommand.CommandId == CommandId.Delete);
                if (cm != null && cm.ItemCommand.CanExecute(cm.Parameter))
                    cm.ItemCommand.Execute(cm.Parameter);
            }
        }

        /// <summary>
        /// Enabled only when the selected node's context menu holds a command whose CommandId is
        /// Delete. The value is re-read whenever the selected node changes or
        /// RaiseCurrentObjectUpdated runs.
        /// </summary>
        public bool DeleteCmdCanExecute(object parameter)
        {
            return SelectedProjectNode.ContextMenuItems.Any(mi => mi.ItemCommand != null && mi.ItemCommand.CommandId == CommandId.Delete);
        }

        /// <summary>
        /// Reloads the project, then fetches local copies in two passes. The first covers
        /// Primary-repository items, logging in once per datasource and skipping datasources that
        /// could not connect. The second covers PW_Mapped items, where WIP items go through
        /// GetMappedPath and the others through GetLocalPath. Document mapping is then rebuilt and
        /// the view refreshed.
        /// </summary>
        public void DownloadAllCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (new ScopesLogger())
            {
                ProjectDocument.Reload(true);
                ProjectDocument.SyncWIPItems();
                string errors = null;
                // Used as a set of datasource names that failed to connect, so every later item on
                // those datasources is skipped without another login attempt.
                var noConnectDatasources = new Dictionary<string, string>();
                foreach (PwdiProject.ProjectItem it in ProjectDocument.Project.ItemsFlat.Where(it => it.Document != null && it.Document.Repository.RepositoryType == RepositoryType.Primary))
                {
                    var conn = ((ISession)PwdiProjectPresentationDms.Dms.Provider).GetConnectionByDocument(it.Document.RepositoryId);
                    // With no known connection the document is opened in GET_ATTACH mode, which is
                    // this item's only fetch in the pass. The connection is looked up again
                    // afterwards, and if it exists but is not logged in its datasource is recorded
                    // as failed.
                    if (conn == null)
                    {
                        bool isLocal = true;
                        PwdiProjectPresentationDms.Dms.Provider.Document.Open(it.Document.RepositoryId, DmsApi.OpenDocumentMode.GET_ATTACH, ref errors, ref isLocal);
                        conn = ((ISession)PwdiProjectPresentationDms.Dms.Provider).GetConnectionByDocument(it.Document.RepositoryId);
                        if (conn != null && !conn.IsLoggedIn)
                        {
                            if (!noConnectDatasources.ContainsKey(conn.Datasource))
                                noConnectDatasources.Add(conn.Datasource, conn.Datasource);
                        }
                    }
                    else
                    {
                        if (!conn.IsLoggedIn)
                        {
                            // For example, if items A and B share datasource D and login fails for
                            // A, then D is recorded and B is skipped here.
                            if (noConnectDatasources.ContainsKey(conn.Datasource))
                                continue;
                            if (!conn.Login())
                            {
                                // The ContainsKey check just above guarantees the key is new at
                                // this point.
                                noConnectDatasources.Add(conn.Datasource, conn.Datasource);
                                continue;
                            }
                        }
                        // Active items of a WIP folder that uses a mapped local folder are fetched
                        // through the mapped path. All other items get a writable local copy
                        // through UpdateLocalCopy.
                        if (it.ParentFolder.FolderRole == FolderRole.WIP && it.IsActive && it.ParentFolder.UsesMappedLocalFolder)
                        {
                            bool useSrcSymLink;
                            ProjectDocument.GetMappedPath(it, true, out useSrcSymLink);
                        }
                        else 
                        {
                            PwdiProjectPresentationDms.Dms.Provider.Document.UpdateLocalCopy(it.Document.RepositoryId, DmsApi.UpdateDocumentFlags.GETWRITE, out errors);
                        }
                    }
                }
                // PW_Mapped items get no login handling. WIP items are resolved through
                // GetMappedPath, and the others through GetLocalPath with true.
                foreach (PwdiProject.ProjectItem it in ProjectDocument.Project.ItemsFlat.Where(it => it.Document != null && it.Document.Repository.RepositoryType == RepositoryType.PW_Mapped))
                {
                    if (it.ParentFolder.FolderRole == FolderRole.WIP)
                    {
                        bool useSrcSymLink;
                        ProjectDocument.GetMappedPath(it, true, out useSrcSymLink);
                    }
                    else 
                    {
                        it.GetLocalPath(true);
                    }
                }

                // Mapping is rebuilt only after both passes, so it reflects the newly fetched
                // files.
                ProjectDocument.ReinitialiseDocumentMapping();
                RaiseProjectChanged();
            }
        }

        public bool DownloadAllCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        /// <summary>
        /// Empties the list, announces HasNotifications, disables the clear button through its
        /// CanExecute and closes the popup. Clear does not take _notificationsLock.
        /// </summary>
        public void ClearIssuesCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                Notifications.Clear();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasNotifications));

                ClearIssuesCmd.RaiseCanExecuteChanged();
                IsPopupOpened = false;
            }
        }

        public bool ClearIssuesCmdCanExecute(object parameter)
        {
            return HasNotifications;
        }

        #region Notification controls
        /// <summary>
        /// Sort of warnings popup
        /// </summary>
        public bool HasNotifications
        {
            get
            {
                // False both when the collection has not been created and when it is empty.
                return Notifications != null && Notifications.Count > 0;
            }
        }
        public ObservableCollection<NotifyItem> Notifications { get; set; }
        /// <summary>
        /// Adds under the shared lock and caps the list at 1000 entries by dropping the oldest, so
        /// the 1001st add removes the first item. Notifications are raised after the lock is
        /// released.
        /// </summary>
        public void AddNotification(NotifyItem notification)
        {
            lock (_notificationsLock)
            {
                Notifications.Add(notification);

                if (Notifications.Count > 1000)
                    Notifications.Remove(Notifications.First());
            }

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasNotifications));
            ClearIssuesCmd.RaiseCanExecuteChanged(); // Popup and Clear Issues button related.
        }

        #region IMPLEMENTATIONS OF IProjectHolder
        /// <summary>
        /// The nodes depend on having ProjectBrowserViewModel available.
        /// </summary>
        ProjectBrowserViewModel IProjectHolder.ProjectBrowserViewModel { get { return this; } }
        /// <summary>
        /// Record commands use this interface to retrieve and change parameters.
        /// </summary>
        public IParameterProvider ParameterProvider { get { return _paramProvider; } }

        /// <summary>
        /// Called when project content changes, giving an opportunity to recalculate any dependencies.
        /// </summary>
        public ILinkService LinkReloader { get { return _linkReloader; } }
        #endregion
        #endregion

        /// <summary>
        /// Selects the matching tree node and expands its ancestors so it becomes visible, and does
        /// nothing when GetNodeVm finds no node.
        /// </summary>
        public void Navigate(IWithParentFolder pi)
        {
            var node = GetNodeVm(pi);

            if (node != null)
            {
                node.IsSelected = true;
                node.ExpandParents();
            }
        }

        public BaseTreeNodeVm GetNodeVm(IWithParentFolder pi)
        {
            if (!(pi is NamedObject)) // This component does not support cases when the object is not a "named object" (a member of a project tree).
                return null;
            var path = pi.PresentationPath;

            BaseTreeNodeVm pair = ProjectRoot.First();

            foreach (var folder in path)
            {
                var folderNode = pair.Children.FirstOrDefault(c => c.Object.Id == folder.Id);

                if (folderNode != null)
                    pair = folderNode;
                else
                    return null;
            }

            return pair.Children.FirstOrDefault(c => c.Object.Id == (pi as NamedObject).Id); // This component does not support cases when the object is not a "named object" (a member of a project tree).
        }

        /// <summary>
        /// Invalidates the found node's children and re-syncs a folder or item node with its
        /// object. When no node is found, both type checks fail on null and nothing happens.
        /// </summary>
        public void Update(IWithParentFolder pi)
        {
            var node = GetNodeVm(pi);

            if (node != null)
            {
                node.InvalidateChildren();
            }

            if (node is FolderNodeViewModel)
                (node as FolderNodeViewModel).SyncWithObject();
            if (node is ItemNodeViewModel)
                (node as ItemNodeViewModel).SyncWithObject();
        }

        /// <summary>
        /// Recomputes command availability from the root node down and re-expands the selected
        /// node's parents. It does nothing when no project is open.
        /// </summary>
        public void UpdateCommandsAvailability()
        {
            if (ProjectDocument != null)
            {
                var node = ProjectRoot.First();
                node.UpdateCommandsAvailability();
                if (SelectedProjectNode != null)
                    SelectedProjectNode.ExpandParents();
            }
        }

        /// <summary>
        /// Acts only when the selected node's object is a linked item whose link matches path,
        /// using the Project Share path form for share-mapped items and the raw LinkedPath
        /// otherwise. In that case it runs the node's ShowInExplorer context command with the item,
        /// and any mismatch or missing command returns silently.
        /// </summary>
        public void OpenHyperlink(string path)
        {
            if (!(SelectedProjectNode.Object is ILinkedItem)) // This component does not support cases when the object is not a "named object" (a member of a project tree).
                return;

            var itm = SelectedProjectNode.Object as ILinkedItem;
            if (itm.IsProjectShareMapped)
            {
                if (itm.LinkedPath.GetProjectSharePath() != path)
                    return;
            }
            else
            {
                if (itm.LinkedPath != path)
                    return;
            }

            var cm = SelectedProjectNode.ContextMenuItems.Where(mi => mi.ItemCommand != null).FirstOrDefault(mi => mi.ItemCommand.CommandId == CommandId.ShowInExplorer);

            if (cm == null)
                return;
            cm.ItemCommand.Execute(itm);
        }
        #endregion
    }
}
