/*
 * Drives a project browser: it holds the tree of node view models for the open project, runs the
 * commands that open, create, close, reload, delete and download projects, and keeps a capped list
 * of notifications. The project itself lives in the injected ProjectDocumentManager. Each time the
 * manager raises PropertyChanged, or a command changes the open project, RaiseProjectChanged drops
 * the cached tree, and ProjectRoot rebuilds it on next read. Project creation runs through
 * NewCmdExecute: it picks the source, runs the creation dialog, builds the project from a template
 * or from scratch, adds the work-in-progress and standards folders, saves, uploads and opens it.
 * GetNodeVm, Navigate, Update and OpenHyperlink find tree nodes by walking folder ids down from
 * the single root node.
 */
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

using DmsApi;
using DmsApi.Dialogs;
using DmsApi.Interfaces;

using ProjectWise.Integrations.Common.Utils;
using PwdiProject;

using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.Utils;

using SolriLia;


namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Also serves as the IProjectHolder for the node view models it creates, handing out itself
    /// and the injected providers.
    /// </summary>
    public sealed class ProjectBrowserViewModel : PropertyObservable, IProjectHolder
    {
        /// <summary>
        /// The single source of project state: ProjectDocument, ProjectCanBeHostedOnShare and every
        /// open, close and create call read or go through this manager.
        /// </summary>
        private SolriLia.ProjectDocumentManager _pdm;
        private readonly IParameterProvider _paramProvider;
        private readonly ILinkService _linkReloader;

        private readonly IAppInfoProvider _appInfo;

        private BaseTreeNodeWithCommandsVm _selectedProjectNode;
        /// <summary>
        /// Backing field for the list-view selection; RaiseProjectChanged clears it directly,
        /// without a change notification.
        /// </summary>
        private NamedObject _selectedProjectItem;

        /// <summary>
        /// The commands are built before the manager's PropertyChanged is subscribed, because that
        /// handler calls RaiseProjectChanged, which calls RaiseCanExecuteChanged on CloseCmd,
        /// ReloadCmd and DownloadAllCmd.
        /// </summary>
        public ProjectBrowserViewModel(SolriLia.ProjectDocumentManager pdm, IParameterProvider paramProvider, ILinkService linkReloader, IAppInfoProvider appInfo, IntPtr mainWindow)
        {
            OpenCmd = new RelayCommand(o => OpenCmdCanExecute(o), o => OpenCmdExecute(o));
            CloseCmd = new RelayCommand(o => CloseCmdCanExecute(o), o => CloseCmdExecute(o));
            NewCmd = new RelayCommand(o => NewCmdCanExecute(o), o => NewCmdExecute(o));
            ReloadCmd = new RelayCommand(o => ReloadCmdCanExecute(o), o => ReloadCmdExecute(o));
            DeleteCmd = new RelayCommand(o => DeleteCmdCanExecute(o), o => DeleteCmdExecute(o));
            DownloadAllCmd = new RelayCommand(o => DownloadAllCmdCanExecute(o), o => DownloadAllCmdExecute(o));
            ClearIssuesCmd = new RelayCommand(o => ClearIssuesCmdCanExecute(o), o => ClearIssuesCmdExecute(o));

            // The settings collection is created when missing so the recent list always has a
            // collection to read; the lambda reads the setting on every call, so it also sees a
            // collection assigned later.
            if (Properties.Settings.Default.RecentProjects == null)
            {
                Properties.Settings.Default.RecentProjects = new StringCollection();
            }
            RecentListViewModel = new RecentListViewModel(this, () => Properties.Settings.Default.RecentProjects);
            _pdm = pdm;
            // Every property change on the manager, whatever its name, discards and rebuilds the
            // whole tree.
            _pdm.PropertyChanged += (_, __) => RaiseProjectChanged();
            Notifications = new ObservableCollection<NotifyItem>();

            // Lets WPF bindings read Notifications while other threads add to it, provided they
            // hold the same lock, as AddNotification does; the lock field's initializer has
            // already run before this constructor body.
            BindingOperations.EnableCollectionSynchronization(Notifications, _notificationsLock);
            _appInfo = appInfo;
            _linkReloader = linkReloader;
            _paramProvider = paramProvider;
            // MainWindow is static, so each new instance overwrites the handle that all instances
            // share.
            MainWindow = mainWindow;
        }

        #region Project Sources

        /// <summary>
        /// Created on first read and kept for the instance's lifetime.
        /// </summary>
        ObservableCollection<ProjectSourceVm> _projectSources;
        /// <summary>
        /// Two sources, share and datasource. Each NewProjectCmd passes a fixed SourceType to
        /// NewCmdExecute, so the source-selection dialog is skipped, because NewCmdExecute only
        /// prompts when the parameter is null or NotSet.
        /// </summary>
        public ObservableCollection<ProjectSourceVm> ProjectSources
        {
            get
            {
                if (_projectSources == null)
                {
                    _projectSources = new ObservableCollection<ProjectSourceVm>()
                    {
                        new ProjectSourceVm()
                        {
                            SrcName = LocalizedStrings.SelectSourceVM_SelectSourceVM_CONNECT,
                            SrcImage = "/PwdiProjectPresentation;component/Images/ProjectShare16.png",
                            SrcTooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_Share__Technology_Preview_,
                            NewProjectCmd = new RelayCommand(o => NewCmdCanExecute(o), o => NewCmdExecute(SourceType.Connect)),
                        },
                        new ProjectSourceVm()
                        {
                            SrcName = LocalizedStrings.SelectSourceVM_SelectSourceVM_ProjectWise,
                            SrcImage = "/PwdiProjectPresentation;component/Images/pwdi_16_low.png",
                            SrcTooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_datasource,
                            NewProjectCmd = new RelayCommand(o => NewCmdCanExecute(o), o => NewCmdExecute(SourceType.ProjectWise)),
                        }
                    };
                }
                return _projectSources;
            }
        }

        /// <summary>
        /// Static handle used as the owner of the creation window; zero means none was supplied.
        /// </summary>
        private static IntPtr _mainWindow = IntPtr.Zero;
        public static IntPtr MainWindow
        {
            get
            {
                // With no stored handle, the current process's main window handle is looked up
                // again on every read instead of being cached.
                if (_mainWindow == IntPtr.Zero)
                {
                    return Process.GetCurrentProcess().MainWindowHandle;
                }
                return _mainWindow;
            }
            private set { _mainWindow = value; }
        }
        #endregion Project Sources

        #region RecentProjectList

        public RecentListViewModel RecentListViewModel { get; set; }
        #endregion RecentProjectList

        /// <summary>
        /// Pass-through to the manager. OpenCmdExecute, LoadProject and OpenProject check it before
        /// any share-based operation.
        /// </summary>
        public bool ProjectCanBeHostedOnShare
        {
            get
            {
                return _pdm.ProjectCanBeHostedOnShare;
            }
            set
            {
                _pdm.ProjectCanBeHostedOnShare = value;
            }
        }

        /// <summary>
        /// Null while no project is open; the Close, Reload and DownloadAll commands are enabled
        /// only when it is not null.
        /// </summary>
        public ProjectDocument ProjectDocument
        {
            get
            {
                return _pdm.CurrentProject;
            }
        }

        /// <summary>
        /// Setting _nodes to null makes the next ProjectRoot read build a fresh root from the
        /// current project. The notifications for ProjectDocument and ProjectRoot make bindings
        /// re-read both. The three commands whose CanExecute tests ProjectDocument are then
        /// refreshed.
        /// </summary>
        public void RaiseProjectChanged()
        {
            // creating new tree

            _nodes = null;

            _selectedProjectItem = null;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectDocument));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectRoot));
            CloseCmd.RaiseCanExecuteChanged();
            ReloadCmd.RaiseCanExecuteChanged();
            DownloadAllCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Sets the selection to null and then back, so the setter, which has no equality check,
        /// raises two notifications and the list view re-reads the item. When obj has the same Id
        /// as the current item, the new instance takes its place: current Id 5 and obj Id 5 shows
        /// obj; obj Id 7 keeps the current item.
        /// </summary>
        public void RaiseCurrentObjectUpdated(NamedObject obj)
        {
            var current = SelectedProjectItem;
            SelectedProjectItem = null;
            if (current != null && obj != null && obj.Id == current.Id)
            {
                current = obj;
            }
            SelectedProjectItem = current;
            DeleteCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// SelectedProjectNode property, is used to specify the selected node in the tree view of the project browser
        /// </summary>
        public BaseTreeNodeWithCommandsVm SelectedProjectNode
        {
            get { return _selectedProjectNode; }
            set
            {
                // Only clearing the selection deselects the old node; replacing it with another
                // node leaves the old node's IsSelected as it is.
                if (_selectedProjectNode != null && value == null)
                {
                    _selectedProjectNode.IsSelected = false;
                }
                _selectedProjectNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedProjectNode));
                // DeleteCmd availability depends on the selected node's context menu, so it is
                // re-evaluated on every selection change.
                this.DeleteCmd.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// SelectedProjectItem property, is used to specify the selected object in the list view
        /// </summary>
        public NamedObject SelectedProjectItem
        {
            get { return _selectedProjectItem; }
            set
            {
                // No equality check, so assigning the same value still raises PropertyChanged;
                // RaiseCurrentObjectUpdated relies on this.
                _selectedProjectItem = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedProjectItem));
            }
        }

        List<ProjectNodeViewModel> _nodes;
        /// <summary>
        /// Returns null while no project is open; otherwise a one-element list (tree views bind to
        /// collections) holding an expanded root with no parent. GetNodeVm and
        /// UpdateCommandsAvailability use its First element.
        /// </summary>
        public List<ProjectNodeViewModel> ProjectRoot
        {
            get
            {
                if (_nodes == null && ProjectDocument != null)
                {
                    _nodes = new List<ProjectNodeViewModel> { new ProjectNodeViewModel(null, ProjectDocument.Project, this) { IsExpanded = true } };
                }
                return _nodes;
            }
        }

        #region Issues Popup

        public bool IsPopupOpened
        {
            get { return _isPopupOpened; }
            set
            {
                // Guard so that setting the same value raises no notification.
                if (_isPopupOpened == value)
                {
                    return;
                }

                _isPopupOpened = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPopupOpened));
            }
        }
        #endregion Issues Popup
        #region Commands

        // In Command Block

        private bool _commandtIsInProgress;
        /// <summary>
        /// The setter also raises IsEnabled, because IsEnabled is derived from the same field and
        /// has no setter of its own.
        /// </summary>
        public bool CommandIsInProgress
        {
            get { return _commandtIsInProgress; }
            set
            {
                if (_commandtIsInProgress == value) return;
                _commandtIsInProgress = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CommandIsInProgress));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsEnabled));
            }
        }

        /// <summary>
        /// Always the inverse of CommandIsInProgress.
        /// </summary>
        public bool IsEnabled
        {
            get { return !_commandtIsInProgress; }
        }

        public RelayCommand OpenCmd { get; set; }
        public RelayCommand CloseCmd { get; set; }
        public RelayCommand NewCmd { get; set; }
        public RelayCommand ReloadCmd { get; set; }
        public RelayCommand DeleteCmd { get; set; }
        public RelayCommand DownloadAllCmd { get; set; }
        public RelayCommand ClearIssuesCmd { get; set; }

        #endregion Commands

        private bool _isPopupOpened;

        /// <summary>
        /// Exposes the same manager held in _pdm; the private setter writes that field.
        /// </summary>
        public SolriLia.ProjectDocumentManager ProjectDocManager
        {
            get { return this._pdm; }
            private set { this._pdm = value; }
        }

        /// <summary>
        /// Called when OpenCmd is executed
        /// Lets the user select the project source and the project to open
        /// </summary>
        public void OpenCmdExecute(object parameter)
        {
            // Both scopes are disposed on every exit, including the early return when share
            // hosting is off.
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                // A null result means the user cancelled, and neither branch below runs.
                SourceType? srcSelected = SelectSource.SelectSourceDlg(this);
                if (srcSelected == SourceType.ProjectWise)
                {
                    // Single-selection, server-only browse dialog filtered to project files. It
                    // starts in the manager's last used project folder when there is one,
                    // otherwise with no folder.
                    var openDialog = new SelectDocumentDialog(PwdiProjectPresentationDms.Dms.Provider)
                    {
                        MultipleSelection = false,
                        AllowLocal = false,
                        AllowDSSwitch = true,
                        Filter = String.Format("*{0} |*{0}||", ".PwdiProj"),
                        ReadOnly = true,
                        Folder = _pdm.LastUsedProjectFolderOdmaId == null ? null : new DmsApi.Folder(_pdm.LastUsedProjectFolderOdmaId, PwdiProjectPresentationDms.Dms.Provider)
                    };

                    if (openDialog.ShowDialog() == DmsDialogResult.OK)
                    {
                        // MultipleSelection is false, so the first selected id is the chosen
                        // project.
                        OpenProject(openDialog.SelectedOdmaids.First());
                    }
                }
                if (srcSelected == SourceType.Connect)
                {
                    if (!this.ProjectCanBeHostedOnShare)
                    {
                        Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                        return;
                    }

                    String selectedShareId = "";
                    String selectedShareName = "";
                    // ChooseProject fills the share id and name through the ref arguments; only a
                    // true result opens the project.
                    if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.ProjectBrowserViewModel_OpenCmdExecute_Select_Project, 0U, ref selectedShareId, ref selectedShareName))
                    {
                        OpenProject(selectedShareId);
                    }
                }
            }
        }

        /// <summary>
        /// Open the project with a specified ODMAID
        /// </summary>
        /// <param name="odmaid"></param>
        /// <param name="recentList"></param>
        /// <returns></returns>
        public ProjectDocument LoadProject(string odmaid, RecentListViewModel recentList=null)
        {
            // Any id that is not an ODMA id is treated as a share id and refused when share
            // hosting is off. Unlike OpenProject, this returns the manager's document without
            // rebuilding the tree and passes on the given recent list, which may be null.
            if (!odmaid.IsOdmaid() && !ProjectCanBeHostedOnShare)
            {
                Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                return null;
            }

            if (odmaid.IsOdmaid())
            {
                // Only the datasource case passes the id along to feature tracking.
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectPW, odmaid);
            }
            else
            {
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectShare);
            }

            return _pdm.LoadProject(odmaid, recentList, false);
        }

        /// <summary>
        /// Open the project a spesified id (Datasource .oda, or ProjectShare uuid string)
        /// </summary>
        /// <param name="odmaid">Object ID</param>
        public void OpenProject(string odmaid)
        {
            // Same share-hosting guard and feature tracking as LoadProject. The list selection is
            // cleared before opening, and the tree is rebuilt only when the manager reports
            // success.
            if (!odmaid.IsOdmaid() && !ProjectCanBeHostedOnShare)
            {
                Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                return;
            }

            if (odmaid.IsOdmaid())
            {
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectPW, odmaid);
            }
            else
            {
                ProjectDocManager.TrackFeature(FeatureTrackingIds.LoadProjectShare);
            }
            SelectedProjectItem = null;
            if (_pdm.OpenProject(odmaid, this.RecentListViewModel, false))
            {
                RaiseProjectChanged();
            }
        }

        /// <summary>
        /// Returns true if the Open command can be executed
        /// </summary>
        public bool OpenCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Called when CloseCmd is executed
        /// </summary>
        public void CloseCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                // Guard so closing with no open project changes nothing and raises nothing.
                if (_pdm.CurrentProject != null)
                {
                    _pdm.CloseCurrentProject();
                    RaiseProjectChanged();
                }
            }
        }
        /// <summary>
        /// Returns true if the Close command can be executed
        /// </summary>
        public bool CloseCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        /// <summary>
        /// Returns the first folder with the given role. Only when none exists is a new folder
        /// created with the given name and added to the project, so the name is ignored for an
        /// existing folder. The WIP and standards set-up both rely on this.
        /// </summary>
        public ProjectFolder CreateIfNotExist(Project project, FolderRole role, String name)
        {
            var wip = project.Folders.FirstOrDefault(f => f.FolderRole == role);
            if (wip != null)
            {
                return wip;
            }
            wip = new ProjectFolder() { Name = name, FolderRole = role, Project = project };
            project.Add(wip);
            return wip;
        }

        /// <summary>
        /// Saves the template to projectPath and loads a fresh Project from that file, so all later
        /// edits go to the new object. It returns null after a failed standards copy, once it has
        /// shown a message and deleted the new datasource document; NewCmdExecute then stops.
        /// </summary>
        private PwdiProject.Project CreateProjectByTemplate(String projectPath, String projectDocId, PwdiProject.Project template, bool copyStandards, DmsApi.Folder projectFolder, string shareProjectId)
        {
            template.SaveAs(projectPath);
            var projectClone = new PwdiProject.Project(projectPath);
            projectClone.Load();

            // remove child nodes from standards
            if (!string.Equals(shareProjectId, projectClone.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
            {
                // ToList takes a snapshot because the loop removes entries from Folders.
                foreach (var std in projectClone.Folders.Where(f => f.IsProjectShareMapped).ToList())
                {
                    var chfolders = new List<ProjectFolder>();
                    var items = new List<ProjectItem>();
                    std.CollectChildren(chfolders, items);
                    // Items are removed first, then each subfolder's items and the subfolder
                    // itself, and finally the mapped folder.
                    foreach (var item in items)
                    {
                        projectClone.Remove(item);
                    }
                    foreach (var chfolder in chfolders)
                    {
                        foreach (var item in chfolder.Items)
                        {
                            projectClone.Remove(item);
                        }
                        projectClone.Remove(chfolder);
                    }
                    projectClone.Remove(std);
                }
            }

            if (copyStandards)
            {
                // copy standards
                foreach (var std in projectClone.Folders.Where(f => f.FolderRole == FolderRole.StandardsFolder && f.IsPwMapped && projectDocId.GetDatasource() == f.MappedRepositoryFolder.RepositoryId.GetDatasource()).ToList())
                {
                    String id;
                    try
                    {
                        // CopyFolder returns the copy's id; an empty id is treated as a failure,
                        // the same as an exception.
                        id = PwdiProjectPresentationDms.Dms.Provider.Folder.CopyFolder(std.MappedRepositoryFolder.RepositoryId, projectFolder.OdmaId);
                        if (String.IsNullOrEmpty(id))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                                    LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                    MessageBoxButton.OK, MessageBoxImage.Error);

                            // Only an ODMA id names a datasource document that can be deleted
                            // here; a share id is left alone.
                            if (projectDocId.IsOdmaid())
                            {
                                PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                            }

                            return null;
                        }
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                                LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Error);

                        if (projectDocId.IsOdmaid())
                        {
                            PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                        }

                        return null;
                    }

                    // connected project

                    var connectedProject = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(std.MappedRepositoryFolder.RepositoryId);
                    // Guid.Empty means the source folder has no connected project, so there is
                    // nothing to carry over to the copy.
                    if (connectedProject != Guid.Empty)
                    {
                        PwdiProjectPresentationDms.Dms.Provider.Folder.SetConnectedProject(id, connectedProject);
                    }

                    // update paths
                    var oldMoniker = std.MappedRepositoryFolder.RepositoryPath;
                    var newMoniker = PwdiProjectPresentationDms.Dms.Provider.Folder.GetMoniker(id);
                    std.MappedRepositoryFolder.RepositoryId = id;
                    std.MappedRepositoryFolder.RepositoryPath = newMoniker;

                    var folders = new List<ProjectFolder>();
                    var files = new List<ProjectItem>();

                    std.CollectChildren(folders, files);

                    foreach (var fldchld in folders.Where(f => f.IsPwMapped))
                    {
                        // A child path of oldMoniker plus "\Sub" becomes newMoniker plus "\Sub".
                        // Replace swaps every occurrence of the old moniker, not just the prefix.
                        var newPath = fldchld.MappedRepositoryFolder.RepositoryPath.Replace(oldMoniker, newMoniker);
                        var newId = PwdiProjectPresentationDms.Dms.Provider.OdmaidFromFolderMoniker(newPath);
                        // When the rewritten path does not resolve to an id, that child keeps its
                        // original mapping.
                        if (String.IsNullOrEmpty(newId))
                        {
                            continue;
                        }
                        fldchld.MappedRepositoryFolder.RepositoryPath = newPath;
                        fldchld.MappedRepositoryFolder.RepositoryId = newId;
                    }
                    foreach (var fchld in files.Where(f => f.IsPwMapped))
                    {
                        var newPath = fchld.Document.RepositoryPath.Replace(oldMoniker, newMoniker);
                        var newId = PwdiProjectPresentationDms.Dms.Provider.OdmaidFromDocumentMoniker(newPath);
                        if (String.IsNullOrEmpty(newId))
                        {
                            continue;
                        }
                        fchld.Document.RepositoryPath = newPath;
                        fchld.Document.RepositoryId = newId;
                    }
                }
            }
            return projectClone;
        }

        /// <summary>
        /// The work-in-progress folder is created even when no working document was given; only the
        /// item is optional.
        /// </summary>
        private void InitialiseWorkInProgress(Project project, String documentPath)
        {
            var wip = CreateIfNotExist(project, FolderRole.WorkingFolder, "Work in progress");
            if (String.IsNullOrEmpty(documentPath)) return;
            var fileName = Path.GetFileName(documentPath);
            // The path stored as both id and path is the one GetNetworkPathFromMappedDrivePath
            // returns for the given document path.
            var linkedPath = documentPath.GetNetworkPathFromMappedDrivePath();
            var wipItem = new ProjectItem()
            {
                Name = fileName,
                Phase = Phase.ConstructionDocumentation,
                Type = InformationType.NativeContent,
                Document = new RepositoryObjectRef()
                {
                    Repository = new Repository() { RepositoryType = RepositoryType.File },
                    RepositoryId = linkedPath,
                    RepositoryPath = linkedPath,
                    OriginalName = fileName
                }
            };
            // The item is added both to the folder and to the project, in the same way
            // CreateIfNotExist adds new folders to the project.
            wip.Add(wipItem);
            project.Add(wipItem);
        }

        /// <summary>
        /// Maps the project's standards folder to pwFolder, or to a copy of it when copyStandards
        /// is set. On a failed copy it shows a message, deletes the new datasource document and
        /// returns false, and NewCmdExecute then stops before saving.
        /// </summary>
        private bool InitialiseStandardsFolder(Project project, String projectDocId, DmsApi.Folder pwFolder, bool copyStandards, DmsApi.Folder projectFolder)
        {
            // copy standards

            Folder srcStandards = pwFolder;
            if (copyStandards)
            {
                String id;
                try
                {
                    // With no project folder, the copy is created inside the source folder itself.
                    id = PwdiProjectPresentationDms.Dms.Provider.Folder.CopyFolder(pwFolder.OdmaId, projectFolder != null ? projectFolder.OdmaId : pwFolder.OdmaId);
                    if (String.IsNullOrEmpty(id))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                                LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Error);

                        if (projectDocId.IsOdmaid())
                        {
                            PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                        }

                        return false;
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                            MessageBoxButton.OK, MessageBoxImage.Error);

                    if (projectDocId.IsOdmaid())
                    {
                        PwdiProjectPresentationDms.Dms.Provider.Document.Delete(projectDocId);
                    }

                    return false;
                }

                // From here on the standards folder points at the copy rather than the original.
                srcStandards = new Folder(id, PwdiProjectPresentationDms.Dms.Provider);

                // connected project

                var connectedProject = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(pwFolder.OdmaId);
                if (connectedProject != Guid.Empty)
                {
                    PwdiProjectPresentationDms.Dms.Provider.Folder.SetConnectedProject(id, connectedProject);
                }
            }

            // standards folder
            ProjectFolder standards = CreateIfNotExist(project, FolderRole.StandardsFolder, "Standards");
            // The standards folder is marked for bound content and then filled from its mapped
            // folder by PopulateDmsItems.
            standards.PopulateWithBoundContent = true;
            standards.MappedRepositoryFolder = new RepositoryObjectRef()
            {
                RepositoryId = srcStandards.OdmaId,
                Repository = new Repository()
                {
                    RepositoryType = RepositoryType.Folder
                },
                RepositoryPath = srcStandards.Moniker,
                OriginalName = srcStandards.Name
            };
            project.PopulateDmsItems(standards);
            return true;
        }

        /// <summary>
        /// Any parameter other than SourceType.Connect, including null, sets up a datasource-based
        /// project. A custom editor from ObservableCommand.Observer takes priority; otherwise a
        /// three-page wizard is built: template, properties, locations. This method does nothing
        /// with the dialog result itself.
        /// </summary>
        public void NewCmdExecuteWizardBased(Object parameter)
        {
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                bool isShareBased = false;
                if (parameter is SourceType src)
                {
                    isShareBased = src == SourceType.Connect;
                }

                var projectInfoVm = new ProjectInfoVm()
                {
                    ProjBrowserVM = this,
                    IsPwBased = !isShareBased,
                    IsShareBased = isShareBased
                };

                Window customProjWizard = ObservableCommand.Observer.GetCustomEditor(projectInfoVm);
                if (customProjWizard == null)
                {
                    // The template page writes into projectInfoVm through ProjInfo, and the
                    // properties and locations pages bind to that same object, so all three pages
                    // share one state.
                    var templateVm = new ProjectTemplateInfoVm() { ProjInfo = projectInfoVm, IsNone = true };

                    customProjWizard = new GenericWizard
                    {
                        MsgProvider = Ump.Provider,
                        VM = new PWDIWizardVm()
                        {
                            WizTitle = PwdiProjectPresentation.LocalizedStrings.ProjWiz_WindowTitle,
                            WizPages = new List<WizPageVm>
                                {
                                    new WizPageVm
                                    {
                                        PageHeader=PwdiProjectPresentation.LocalizedStrings.ProjWiz_TemplatePageTitle,
                                        ContentControl=new ProjectWizard1Template(),
                                        PageContentVm=templateVm,
                                        PageActor = new ProjectWizard1TemplateActor(templateVm)
                                    },
                                    new WizPageVm
                                    {
                                        PageHeader=PwdiProjectPresentation.LocalizedStrings.ProjWiz_PropertiesPageTitle,
                                        ContentControl=new ProjectWizard2Props(),
                                        PageContentVm=projectInfoVm,
                                        PageActor = new ProjectWizard2PropsActor(projectInfoVm)
                                    },
                                    new WizPageVm
                                    {
                                        PageHeader=PwdiProjectPresentation.LocalizedStrings.ProjWiz_TemplatePageTitle,
                                        ContentControl=new ProjectWizard3Locations(),
                                        AllowFinish=true,
                                        PageContentVm=projectInfoVm,
                                        PageActor = new ProjectWizard3LocationsActor(projectInfoVm)
                                    }
                                }
                        }
                    };
                }

                customProjWizard.ShowDialog();
            }
        }

        /// <summary>
        /// Called when NewCmd is executed
        /// </summary>
        public void NewCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                // The parameter must be null or a boxed SourceType; the cast throws for any other
                // type.
                var dlgResult = (SourceType?)parameter;
                if (SourceType.NotSet == dlgResult || dlgResult == null)
                {
                    // Only a missing or NotSet source prompts the user; ProjectSources passes a
                    // fixed source, so the prompt is skipped.
                    dlgResult = SelectSource.SelectSourceDlg(this);
                    if (dlgResult == null)
                    {
                        return; // canceled
                    }
                }

                var createPrVm = new CreateProjectVm(this);
                if (dlgResult == SourceType.ProjectWise)
                {
                    // The location is chosen before the creation window opens; a cancelled browse
                    // leaves the folder or document null and ends the command.
                    createPrVm.BrowseProjectFolderCmdExecute(null);
                    if (createPrVm.ProjectFolder == null)
                    {
                        return;
                    }
                }

                if (dlgResult == SourceType.Connect)
                {
                    createPrVm.BrowseConnectProjectCmdExecute(null);
                    if (createPrVm.ConnectProjectDocument == null)
                    {
                        return;
                    }
                }

                // The owner is the static MainWindow handle, which falls back to the process's
                // main window.
                CreateProjectWindow cpd = new CreateProjectWindow(MainWindow)
                {
                    CreateProjectVm = createPrVm
                };

                try
                {
                    // ShowDialog returns a nullable bool; only true continues, and both false and
                    // null count as cancel.
                    if (cpd.ShowDialog() != true)
                    {
                        return; // canceled
                    }
                }
                catch (Exception ex)
                {
                    ((ILogger)PwdiProjectPresentationDms.Dms.Provider).WriteError($"The exception on attepm to show the project creation dialog:{ex.Message}");
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                var createPrVmDlg = cpd.CreateProjectVm;

                var projectName = createPrVmDlg.ProjectFilename;

                // IndexOfAny returns -1 when none of the characters the file system rejects in a
                // file name occur in the name.
                if (projectName.IndexOfAny(Path.GetInvalidFileNameChars()) > -1)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PSFileNameCannotContainChars,
                            LocalizedStrings.Failed_to_create_the_project_Title,
                            MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                String odmaid = null;
                String projectPath = "";
                if (SourceType.ProjectWise == dlgResult)
                {
                    // Creates the project document in the chosen datasource folder. projectName is
                    // passed by ref, so Create may change it. An empty id means failure; otherwise
                    // the document's local file becomes the project path.
                    odmaid = PwdiProjectPresentationDms.Dms.Provider.Document.Create(createPrVmDlg.ProjectFolder, createPrVmDlg.ProjectName, ref projectName, createPrVmDlg.Description);
                    if (String.IsNullOrEmpty(odmaid))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    projectPath = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetFileName(odmaid);
                }

                if (SourceType.Connect == dlgResult)
                {
                    try
                    {
                        // For a share project, the document was prepared during the browse step,
                        // and its local file path and ID are used.
                        projectPath = cpd.CreateProjectVm.ConnectProjectDocument.ApplicationFilePath;
                        odmaid = cpd.CreateProjectVm.ConnectProjectDocument.ID;
                    }
                    catch (Exception ex)
                    {
                        ((ILogger)PwdiProjectPresentationDms.Dms.Provider).WriteError($"The exception on attepm to access project information:{ex.Message}");
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }

                if (odmaid.IsOdmaid())
                {
                    ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateProjectPW, odmaid);
                }
                else
                {
                    ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateProjectShare);
                }

                PwdiProject.Project project;
                try
                {
                    if (createPrVmDlg.Template != null)
                    {
                        // Passes the share project id so CreateProjectByTemplate can decide
                        // whether to keep share-mapped folders; a null result means it has already
                        // reported and cleaned up.
                        project = CreateProjectByTemplate(projectPath, odmaid, createPrVmDlg.Template.Project, createPrVmDlg.CreateCopyOfStandardsFolder, createPrVmDlg.ProjectFolder, createPrVmDlg.ProjectWiseProjectID);
                        if (project == null)
                        {
                            return;
                        }
                    }
                    else
                    {
                        // A project without a template gets these option values and is saved once,
                        // so the file exists before the edits below.
                        project = new PwdiProject.Project(projectPath) { UseCopyInsteadSymbolicLink = true, UpdateProjectOnOpen = true, SynchronizeFoldersonProjectOpen = false };
                        project.Save();
                    }
                }
                catch (Exception ex)
                {
                    ((ILogger)PwdiProjectPresentationDms.Dms.Provider).WriteError($"The exception on attepm to create projectwise share project:{ex.Message}");
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                project.Name = createPrVmDlg.ProjectName;
                project.Description = createPrVmDlg.Description;

                // work in progress
                InitialiseWorkInProgress(project, createPrVmDlg.WorkingDocument);

                // Standards are set up only when a PW folder was chosen; a false result means the
                // copy failed and the document was already deleted.
                if (createPrVmDlg.PwFolder != null && !InitialiseStandardsFolder(project, odmaid, createPrVmDlg.PwFolder, createPrVmDlg.CreateCopyOfStandardsFolder, createPrVmDlg.ProjectFolder))
                {
                    return;
                }
                project.CreateProjectAttributeSources();
                project.ConnectProjectId = createPrVmDlg.ProjectWiseProjectID;
                project.ConnectProjectName = createPrVmDlg.ProjectWiseProjectName;
                project.Save();

                if (odmaid.IsOdmaid())
                {
                    // Save locally, push to the server, then unlock. The || short-circuits, so the
                    // first step that fails skips the rest and reports failure.
                    if (!PwdiProjectPresentationDms.Dms.Provider.Document.SaveLocally(odmaid) ||
                        !PwdiProjectPresentationDms.Dms.Provider.Document.UpdateServerCopy(odmaid) ||
                        !PwdiProjectPresentationDms.Dms.Provider.Document.UnLock(odmaid, true))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }
                else
                {
                    try
                    {
                        // For a share project, the id and name set just above are replaced with
                        // the share document's ID and Moniker and saved again before the share
                        // document is created.
                        project.ConnectProjectId = createPrVmDlg.ConnectProjectDocument.ID;
                        project.ConnectProjectName = createPrVmDlg.ConnectProjectDocument.Moniker;
                        project.Save();
                        System.Net.HttpStatusCode http_code = createPrVmDlg.ConnectProjectDocument.Create();
                        // Any status other than OK counts as failure; its description is added to
                        // the message.
                        if (http_code != System.Net.HttpStatusCode.OK)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project +"\n"+http_code.ToErrorDescription(),
                                                LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                                MessageBoxButton.OK,
                                                MessageBoxImage.Error);
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        ((ILogger)PwdiProjectPresentationDms.Dms.Provider).WriteError($"The exception on attepm to create projectwise share project:{ex.Message}");
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }

                // The new project is opened through the same manager call as OpenProject, and the
                // tree is rebuilt only on success.
                if (_pdm.OpenProject(odmaid, this.RecentListViewModel, false))
                {
                    RaiseProjectChanged();
                }
            }
        }

        /// <summary>
        /// Returns true if the New command can be executed
        /// </summary>
        public bool NewCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Called when ReloadCmd is executed
        /// </summary>
        public void ReloadCmdExecute(object parameter)
        {
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                // Relies on CanExecute having checked that a project is open; the reload is
                // followed by a WIP sync and a rebuild of the tree.
                ProjectDocument.Reload(true);
                ProjectDocument.SyncWIPItems();
                RaiseProjectChanged();
            }
        }

        /// <summary>
        /// Returns true if the Reload command can be executed
        /// </summary>
        public bool ReloadCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        /// <summary>
        /// Called when DeleteCmd is executed
        /// </summary>
        public void DeleteCmdExecute(object parameter)
        {
            // Runs the Delete entry from the selected node's context menu, and only when that
            // command's CanExecute accepts its parameter. It has no InCommandState scope, and the
            // node must be non-null, as DeleteCmdCanExecute requires.
            using (var logSort = new ScopesLogger())
            {
                var cmd = SelectedProjectNode.ContextMenuItems.FirstOrDefault(mi => mi.ItemCommand != null && mi.ItemCommand.CommandId == CommandId.Delete);
                if (cmd != null && cmd.ItemCommand.CanExecute(cmd.Parameter))
                {
                    cmd.ItemCommand.Execute(cmd.Parameter);
                }
            }
        }

        /// <summary>
        /// Returns true if the Delete command can be executed
        /// </summary>
        public bool DeleteCmdCanExecute(object parameter)
        {
            // Enabled only when a node is selected and its context menu offers a Delete command.
            return SelectedProjectNode != null && SelectedProjectNode.ContextMenuItems.Any(mi => mi.ItemCommand != null && mi.ItemCommand.CommandId == CommandId.Delete);
        }

        /// <summary>
        /// Update all local working copies
        /// </summary>
        public void DownloadAllCmdExecute(object parameter)
        {
            // Reloads and syncs the project, then runs two passes. The first covers folder-type
            // references: it connects or logs in per datasource and refreshes local copies for
            // standards items. The second covers file-type references. After both passes the
            // document mapping is re-initialised and the tree rebuilt.
            using (new InCommandState(this))
            using (var logSort = new ScopesLogger())
            {
                ProjectDocument.Reload(true);
                ProjectDocument.SyncWIPItems();
                // Used as a set of datasource names found offline, so each datasource gets at most
                // one Login call during the pass.
                var offlineDatasets = new Dictionary<string, string>();

                foreach (var item in ProjectDocument.Project.ItemsFlat.Where(it => it.Document != null && it.Document.Repository.RepositoryType == RepositoryType.Folder))
                {
                    var conn = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByDocument(item.Document.RepositoryId);
                    if (conn == null)
                    {
                        String copiedPath = null;
                        bool directCopy = true;
                        // With no connection, the document is opened as a read-only copy and the
                        // connection is looked up again. A datasource still not logged in is
                        // recorded, and the item is skipped either way.
                        PwdiProjectPresentationDms.Dms.Provider.Document.Open(item.Document.RepositoryId, OpenDocumentMode.CopyReadOnly, out copiedPath, out directCopy);
                        var conn1 = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByDocument(item.Document.RepositoryId);
                        // to preven multiple message
                        if (conn1 != null && !conn1.IsLoggedIn && !offlineDatasets.ContainsKey(conn1.Datasource))
                        {
                            offlineDatasets.Add(conn1.Datasource, conn1.Datasource);
                        }
                        continue;
                    }
                    else
                        if (!conn.IsLoggedIn)
                    {
                        // A datasource already recorded as offline is skipped without another
                        // login attempt; a failed Login records it.
                        if (offlineDatasets.ContainsKey(conn.Datasource)) continue; // no more scans
                        if (!conn.Login())
                        {
                            offlineDatasets.Add(conn.Datasource, conn.Datasource);
                            continue;
                        }
                    }

                    // Folder-type items outside a standards folder are only connected above;
                    // nothing else is done with them in this pass.
                    if (item.ParentFolder.FolderRole == FolderRole.StandardsFolder)
                    {
                        if (item.IsActive && item.ParentFolder.UsesMappedLocalFolder)
                        {
                            bool usable;
                            // Called for its download side effect through the true argument; the
                            // returned path and usable flag are not used.
                            var mapped = ProjectDocument.GetMappedPath(item, true, out usable);
                        }
                        else
                        {
                            string copiedName = null;
                            PwdiProjectPresentationDms.Dms.Provider.Document.UpdateLocalCopy(item.Document.RepositoryId, UpdateDocumentFlags.Copy, out copiedName);
                        }
                    }
                }

                // Second pass: file-type references in standards folders go through the project's
                // mapped path, and all others through the item's own local path, both with true as
                // argument.
                foreach (var item in ProjectDocument.Project.ItemsFlat.Where(it => it.Document != null && it.Document.Repository.RepositoryType == RepositoryType.File))
                {
                    if (item.ParentFolder.FolderRole == FolderRole.StandardsFolder)
                    {
                        bool usable;
                        ProjectDocument.GetMappedPath(item, true, out usable);
                    }
                    else
                    {
                        item.GetLocalPath(true);
                    }
                }
                ProjectDocument.ReinitialiseDocumentMapping();
                RaiseProjectChanged();
            }
        }

        /// <summary>
        /// Returns true if the DownloadAll command can be executed
        /// </summary>
        public bool DownloadAllCmdCanExecute(object parameter)
        {
            return ProjectDocument != null;
        }

        public void ClearIssuesCmdExecute(Object parameter)
        {
            using (var logSort = new ScopesLogger())
            {
                // Clearing the list also closes the issues popup. HasNotifications has no setter,
                // so its change is raised here by hand.
                Notifications.Clear();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasNotifications));
                ClearIssuesCmd.RaiseCanExecuteChanged();
                IsPopupOpened = false;
            }
        }

        public bool ClearIssuesCmdCanExecute(Object parameter)
        {
            // ClearIssues is enabled only while at least one notification exists.
            return HasNotifications;
        }

        public bool HasNotifications
        {
            get
            {
                // Computed on read, so code that changes Notifications must raise this name
                // itself, as ClearIssuesCmdExecute and AddNotification do.
                return Notifications != null && Notifications.Count > 0;
            }
        }

        #region Notifications
        private readonly object _notificationsLock = new object();
        /// <summary>
        /// The collection registered for cross-thread synchronization in the constructor; assigning
        /// a new collection would not be registered.
        /// </summary>
        public ObservableCollection<NotifyItem> Notifications
        {
            get;
            set;
        }

        /// <summary>
        /// Callable from any thread, since the add and the trim run under the same lock WPF uses.
        /// At 1000 items, adding one gives 1001 and the oldest is removed, so the count stays at
        /// 1000. The notifications are raised outside the lock.
        /// </summary>
        public void AddNotification(NotifyItem notification)
        {
            lock (_notificationsLock)
            {
                Notifications.Add(notification);
                if (Notifications.Count > 1000)
                {
                    Notifications.Remove(Notifications.First());
                }
            }
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasNotifications));
            ClearIssuesCmd.RaiseCanExecuteChanged();
        }
        #endregion Notifications
        #region IProjectHolder Implementation

        /// <summary>
        /// Explicit implementation that returns this instance.
        /// </summary>
        ProjectBrowserViewModel IProjectHolder.ProjectBrowserViewModel
        {
            get { return this; }
        }

        public IAppInfoProvider AppInfo
        {
            get { return _appInfo; }
        }

        public IParameterProvider ParameterProvider
        {
            get { return _paramProvider; }
        }

        public ILinkService LinkReloader
        {
            get { return _linkReloader; }
        }
        #endregion IProjectHolder Implementation

        #region INavigator implementation

        /// <summary>
        /// Selects the node and expands its ancestors so it becomes visible; an object without a
        /// node in the tree is ignored.
        /// </summary>
        public void Navigate(IWithParentFolder pi)
        {
            var nodevm = GetNodeVm(pi);
            if (nodevm != null)
            {
                nodevm.IsSelected = true;
                nodevm.ExpandParents();
            }
        }

        /// <summary>
        /// Needs an open project, since ProjectRoot is null otherwise. Starting at the root, each
        /// folder in PresentationPath is matched by Id among the current node's children, and the
        /// object is then looked up among the last folder's children. For a path [A, B], it goes
        /// root, then child A, then child B, then the object. It returns null if any step is
        /// missing or if pi is not a NamedObject.
        /// </summary>
        public BaseTreeNodeVm GetNodeVm(IWithParentFolder pi)
        {
            if (!(pi is NamedObject)) return null;

            List<ProjectFolder> path = pi.PresentationPath;

            BaseTreeNodeVm parent = ProjectRoot.First();
            foreach (var folder in path)
            {
                var folderNode = parent.Children.FirstOrDefault(c => c.Object.Id == folder.Id);
                if (folderNode == null)
                {
                    return null;
                }
                parent = folderNode;
            }

            return parent.Children.FirstOrDefault(c => c.Object.Id == (pi as NamedObject).Id);
        }

        #endregion INavigator implementation

        #region IUpdateHandler implementation

        public void Update(IWithParentFolder pi)
        {
            var nodevm = GetNodeVm(pi);
            if (nodevm != null)
            {
                // Invalidates the node's children and then syncs the node with its object; both
                // node types have their own SyncWithObject, hence the two type checks.
                nodevm.InvalidateChildren();
                if (nodevm is FolderNodeViewModel) (nodevm as FolderNodeViewModel).SyncWithObject();
                if (nodevm is ItemNodeViewModel) (nodevm as ItemNodeViewModel).SyncWithObject();
            }
        }

        public void UpdateCommandsAvailability()
        {
            if (ProjectDocument != null)
            {
                // Starts from the single root node; the selected node's ancestors are then
                // expanded again so the selection stays visible.
                ProjectRoot.First().UpdateCommandsAvailability();
                if (SelectedProjectNode != null)
                {
                    SelectedProjectNode.ExpandParents();
                }
            }
        }
        #endregion IUpdateHandler implementation

        #region IShellLinkHandler implementation

        /// <summary>
        /// Needs a selected node. It acts only when that node's object is an ILinkedItem whose path
        /// matches the given one: for share-mapped items the path is first converted with
        /// GetProjectSharePath. It then runs the node's ShowInExplorer menu command, passing the
        /// linked item as the parameter.
        /// </summary>
        public void OpenHyperlink(String path)
        {
            if (!(SelectedProjectNode.Object is ILinkedItem)) return;
            var item = SelectedProjectNode.Object as ILinkedItem;
            if (item.IsProjectShareMapped)
            {
                if (item.LinkedPath.GetProjectSharePath() != path) return;
            }
            else
            {
                if (item.LinkedPath != path) return;
            }

            var itm = SelectedProjectNode.ContextMenuItems.Where(m => (m.ItemCommand != null)).FirstOrDefault(itm1 => itm1.ItemCommand.CommandId == CommandId.ShowInExplorer);
            if (itm == null) return;
            itm.ItemCommand.Execute(item);
        }
        #endregion IShellLinkHandler implementation
    }
}
