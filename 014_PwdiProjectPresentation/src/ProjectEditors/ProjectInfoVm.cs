/*
 * Backs a project-creation page in which the user picks where the project will live (a ProjectWise
 * folder or a Connect share), names it, links a Connect project and edits a tree of folder
 * locations on a working copy of a template project. Choosing a Template seeds the name, storage
 * mode and association. ReInitLocations sets TempProjectTemplate and rebuilds the single root node
 * of Locations, and the location commands forward to whichever tree node is selected.
 * CreateTempTemplateProject builds a project file in the temp folder from these settings.
 * CreateFromTempTemplateProject then writes TempProjectTemplate to the chosen destination and
 * returns that destination's id, or null after showing an error.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;
using DmsApi;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;
using SolriLia;
using PwdiProjectPresentationDms;

namespace PwdiProjectPresentation.ProjectEditors
{
    /// <summary>
    /// Page view model whose mode flags, destination objects and association fields all feed
    /// DestinationPath and HasConnectedProject, so each setter raises change notices for those
    /// derived properties.
    /// </summary>
    public class ProjectInfoVm : PageContentVmBase
    {
        private ProjectDocument _template;
        /// <summary>
        /// Holds the name that was in ProjName before share mode replaced it with the Connect
        /// moniker, so switching share mode off can put it back.
        /// </summary>
        private string _pwProjName;
        private bool _isShareBased;
        private bool _isPwBased;
        private ProjectShareDocument _projectDocument;
        private Folder _projectFolder;
        /// <summary>
        /// Read only while storage is ProjectWise; in Connect mode the HasConnectedProject getter
        /// returns true whatever this holds.
        /// </summary>
        private bool _hasConnectedProject;
        /// <summary>
        /// Holds at most one root node: ReInitLocations clears it and adds a single
        /// TemplateProjectNodeVM, and AddFolder and the default add-location path read element 0.
        /// </summary>
        private readonly ObservableCollection<BaseTreeNodeVm> _locations = new ObservableCollection<BaseTreeNodeVm>();
        private BaseTreeNodeVm _SelectedLocation = null;

        /// <summary>
        /// Each command pairs a can-execute predicate with its action; the add and remove commands
        /// are re-queried whenever SelectedLocation is assigned.
        /// </summary>
        public ProjectInfoVm()
        {
            BrowseAssociatedProj = new RelayCommand(CanExecBrowseAssociatedProj, ExecBrowseAssociatedProj);
            BrowseProjDestination = new RelayCommand(CanExecBrowseProjDestination, ExecBrowseProjDestination);
            AddLocation = new RelayCommand(CanExecAddLocation, ExecAddLocation);
            RemoveLocation = new RelayCommand(CanExecRemoveLocation, ExecRemoveLocation);
        }

        public ProjectBrowserViewModel ProjBrowserVM { get; set; }

        public string ProjName { get; set; }

        public string ProjDescription { get; set; }

        /// <summary>
        /// The project that the location tree edits and that CreateFromTempTemplateProject saves;
        /// it stays null until ReInitLocations or a caller assigns it.
        /// </summary>
        public Project TempProjectTemplate { get; set; } = null;

        public ProjectDocument Template
        {
            get => _template;
            set
            {
                // Assigning null stores only the null; the name, mode and association values
                // copied from an earlier template stay as they are.
                _template = value;
                if (_template == null)
                    return;

                ProjName = _template.Project.Name;
                // ProjName is set before IsShareBased, so when the share flag turns on, its setter
                // stashes this template name and may swap in the Connect moniker.
                IsPwBased = _template.IsProjectWiseHosted;
                IsShareBased = !_template.IsProjectWiseHosted;
                // True only for a ProjectWise-hosted template with a non-empty Connect id; for
                // example, hosted with id "" gives false, and a share-hosted template also gives
                // false here but then reads as true because StorageType is Connect.
                HasConnectedProject = !(!_template.IsProjectWiseHosted || string.IsNullOrEmpty(_template.Project.ConnectProjectId));
                AssociatedProjectID = _template.Project.ConnectProjectId;
                AssociatedProjectPath = _template.Project.ConnectProjectName;

                // ProjName and AssociatedProjectPath are plain auto-properties, and the flag
                // setters notify only on a real change, so every value shown is announced here
                // explicitly.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsShareBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedProjectPath));
            }
        }

        /// <summary>
        /// Browse project destination
        /// </summary>
        public RelayCommand BrowseProjDestination { get; set; }

        /// <summary>
        /// Browse associated project
        /// </summary>
        public RelayCommand BrowseAssociatedProj { get; set; }

        public RelayCommand AddLocation { get; set; }
        public RelayCommand RemoveLocation { get; set; }

        /// <summary>
        /// Only IsPwBased decides the storage; with both flags false the storage counts as Connect,
        /// and IsShareBased is never consulted.
        /// </summary>
        public SourceType StorageType => IsPwBased ? SourceType.ProjectWise : SourceType.Connect;

        public bool IsShareBased
        {
            get => _isShareBased;
            set
            {
                if (_isShareBased != value)
                {
                   _isShareBased = value;

                    // Example: ProjName "Alpha" with a share document whose moniker is "M":
                    // turning on stores "Alpha" and shows "M"; turning off restores "Alpha". The
                    // name is restored only when the stashed name is non-empty, and without a
                    // share document the name is left as it was.
                    if(_isShareBased)
                    {
                        _pwProjName = ProjName;
                        if(ConnectProjectDocument != null)
                            ProjName = ConnectProjectDocument.Moniker; 
                    }
                    else if (!string.IsNullOrEmpty(_pwProjName))
                        ProjName = _pwProjName;

                    // DestinationPath and HasConnectedProject both depend on the storage mode, so
                    // they are re-announced along with the flag and the name.
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsShareBased));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject)); 
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                }
            }
        }

        /// <summary>
        /// Changing this flag flips StorageType, which changes what DestinationPath and
        /// HasConnectedProject return, hence the extra notices.
        /// </summary>
        public bool IsPwBased
        {
            get => _isPwBased;
            set
            {
                if (_isPwBased != value)
                {
                    _isPwBased = value;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwBased));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                }
            }
        }


        public ProjectShareDocument ConnectProjectDocument
        {
            get => _projectDocument;
            set
            {
                // Assigning the same instance again raises nothing; only a different reference
                // updates DestinationPath.
                if (ReferenceEquals(_projectDocument, value))
                    return;
                _projectDocument = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
            }
        }

        public Folder ProjectFolder
        {
            get => _projectFolder;
            set
            {
                if (ReferenceEquals(_projectFolder, value))
                    return;
                _projectFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
            }
        }

        /// <summary>
        /// Returns the share document moniker in Connect mode and the folder moniker in ProjectWise
        /// mode; if the object for the current mode is null, the result is an empty string.
        /// </summary>
        public string DestinationPath
        {
            get
            {
                if (StorageType == SourceType.Connect)
                {
                    if (null != ConnectProjectDocument)
                        return ConnectProjectDocument.Moniker;
                }
                else
                    if (StorageType == SourceType.ProjectWise && ProjectFolder != null)
                    return ProjectFolder.Moniker;
                return string.Empty;
            }
        }

        /// <summary>
        /// Project is asocciated with Connect share
        /// </summary>
        public bool HasConnectedProject
        {
            // The setter raises no notification, so every writer raises the HasConnectedProject
            // notice itself.
            get => StorageType == SourceType.Connect || _hasConnectedProject;
            set => _hasConnectedProject = value;
        }

        /// <summary>
        /// Filled by the Template setter and by both browse commands; read when the project is
        /// stamped with its Connect link.
        /// </summary>
        public string AssociatedProjectID { get; private set; }
        public string AssociatedProjectPath { get; private set; }

        public ObservableCollection<BaseTreeNodeVm> Locations => _locations;
        /// <summary>
        /// Not guarded by equality: every assignment re-queries both location commands, even when
        /// the same node is set again.
        /// </summary>
        public BaseTreeNodeVm SelectedLocation
        {
            get => _SelectedLocation;
            set
            {
                _SelectedLocation = value;
                AddLocation.RaiseCanExecuteChanged();
                RemoveLocation.RaiseCanExecuteChanged();
            }
        }

        public Mapping ProjectMapping { get; set; } = null;

        public Mapping EnvironmentMapping { get; set; } = null;


        #region Commands

        #region Project destination

        /// <summary>
        /// Opens the picker that fits the storage mode; cancelling either dialog leaves all state
        /// unchanged.
        /// </summary>
        private void ExecBrowseProjDestination(object param)
        {
            if (StorageType == SourceType.ProjectWise)
            {
                // Passes the current folder's id as the starting selection; on OK the dialog
                // writes the chosen id back through the ref argument.
                var id = ProjectFolder != null ? ProjectFolder.OdmaId : "";
                if (Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowseProjectFolderCmdExecute_Select_folder_for_the_project,
                    true,
                    false,
                    ref id,
                    true) == DmsDialogResult.OK)
                {
                    ProjectFolder = new Folder(id, Dms.Provider);
                    // The folder name fills in ProjName only while the name is blank, so a name
                    // the user typed survives a change of folder.
                    if (string.IsNullOrEmpty(ProjName))
                        ProjName = ProjectFolder.Name;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                }
            }
            else if (StorageType == SourceType.Connect)
            {
                // The chooser returns the picked project's id and name through these ref
                // variables.
                string projId = string.Empty;
                string projName = string.Empty;

                if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0, ref projId, ref projName))
                {
                    var destinationDoc = new ProjectShareDocument(projId, projName);
                    // A share document that already exists is refused with a message, and the
                    // earlier destination stays selected.
                    if (destinationDoc.Exists)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_The_project_is_already_created_here,
                            LocalizedStrings.CreateProjectWindow_Ok_Click_Project_creation_error,
                            MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                    }

                    // In Connect mode the picked project becomes both the destination and the
                    // associated project, and its name always replaces ProjName, unlike the
                    // ProjectWise branch.
                    ConnectProjectDocument = destinationDoc;

                    ProjName = projName;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                    AssociatedProjectID = projId;
                    AssociatedProjectPath = projName;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedProjectPath));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                }
            }
        }
        private bool CanExecBrowseProjDestination(object param)
        {
            return true;
        }
        #endregion

        #region Connectable project

        /// <summary>
        /// Sets only the association, not the destination; HasConnectedProject = true matters only
        /// in ProjectWise mode, because Connect mode already reports true.
        /// </summary>
        private void ExecBrowseAssociatedProj(object param)
        {
            string projId = string.Empty;
            string projName = string.Empty;

            if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0, ref projId, ref projName))
            {
                HasConnectedProject = true;
                AssociatedProjectID = projId;
                AssociatedProjectPath = projName;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedProjectPath));
            }
        }
        private bool CanExecBrowseAssociatedProj(object param)
        {
            return true;
        }


        #endregion

        #region Locations

        /// <summary>
        /// Asks for confirmation, then removes from the owning project the items CollectChildren
        /// gathers, then each collected subfolder with its direct items, then f itself, and finally
        /// detaches f from its parent. Returns true only when the user answered Yes.
        /// </summary>
        public bool RemoveFolder(ProjectFolder f)
        {
            if (MessageBoxResult.Yes == Ump.Provider.MsgBox(
                "Do you really want to remove location?",
                "Remove location",
                MessageBoxButton.YesNo, MessageBoxImage.Question))
            {
                List<ProjectFolder> children = new List<ProjectFolder>();
                List<ProjectItem> items = new List<ProjectItem>();
                f.CollectChildren(children, items);
                foreach (var item in items)
                {
                    f.Project.Remove(item);
                }

                foreach(var folder in children)
                {
                    foreach (var item in folder.Items)
                    {
                        f.Project.Remove(item);
                    }
                    f.Project.Remove(folder);
                }
                f.Project.Remove(f);
            
                if (f.ParentFolder != null) 
                    f.ParentFolder.Remove(f);

                return true;
            };
            return false;
        }

        /// <summary>
        /// Requires Locations[0] to be the TemplateProjectNodeVM root built by ReInitLocations,
        /// since the cast and index fail otherwise. A non-null parent must match a project folder
        /// by Id, or the method shows a message and returns null.
        /// </summary>
        public ProjectFolder AddFolder(ProjectFolder parent)
        {
            ProjectFolder pfolder = parent;
            TemplateProjectNodeVM _root = (TemplateProjectNodeVM)Locations[0];
            Project prj = (_root.Object as Project);

            if (pfolder != null)
            {
                var qurent = from fld in prj.GetAllFolders()
                                   where (fld.Id == pfolder.Id)
                                   select fld;
                if (qurent.FirstOrDefault() == null)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project,
                        LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
            }

            // The new folder knows its project so the editor dialog can use it, but it is attached
            // only after the dialog returns true; cancel or close leaves the project unchanged and
            // returns null.
            var proj_folder = new ProjectFolder { Project = prj };
            var window = new FolderEditorWindow
            {
                Title = LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                DataContext = new FolderEditorViewModel() { Project = prj, ProjectDocument = null, Folder = proj_folder }
            };

            var res = window.ShowDialog();
            // ShowDialog yields a nullable bool, and both null and false are treated as a cancel.
            if (res != null && (bool)res)
            {
                if (pfolder != null)
                {
                    pfolder.Add(proj_folder);
                } else
                   prj.Add(proj_folder);
                return proj_folder;
            }
            return null;
        }

        /// <summary>
        /// Forwards to the selected node's own create action; with nothing selected, the root node
        /// creates a top-level location.
        /// </summary>
        private void ExecAddLocation(object param)
        {
            if (_SelectedLocation is TemplateProjectNodeVM)
            {
                (_SelectedLocation as TemplateProjectNodeVM).CreateLocationCmdExec(param);
            }
            else if (_SelectedLocation is TemplateFolderNodeVM)
            {
                (_SelectedLocation as TemplateFolderNodeVM).ExecCreateLocation(param);
            }
            else if (_SelectedLocation == null)
            {
                // Create project object by default
                (Locations[0] as TemplateProjectNodeVM).CreateLocationCmdExec(null);
            }
        }

        /// <summary>
        /// Mirrors the dispatch in ExecAddLocation: the root and an empty selection always allow
        /// adding, a folder node decides for itself, and any other node type disables the command.
        /// </summary>
        private bool CanExecAddLocation(object param)
        {
            if (_SelectedLocation is TemplateProjectNodeVM)
                return true;
            else if (_SelectedLocation is TemplateFolderNodeVM)
                return (_SelectedLocation as TemplateFolderNodeVM).CanExecCreateLocation(param);
            else if (_SelectedLocation == null)
                return true;
            else
                return false;

        }

        /// <summary>
        /// Only folder nodes can be removed, so the root node is never deleted through this
        /// command.
        /// </summary>
        private void ExecRemoveLocation(object param)
        {
            if (_SelectedLocation is TemplateFolderNodeVM)
            {
                (_SelectedLocation as TemplateFolderNodeVM).ExecRemoveLocation(param);
            }
        }

        private bool CanExecRemoveLocation(object param)
        {
            return (_SelectedLocation is TemplateFolderNodeVM &&
                (_SelectedLocation as TemplateFolderNodeVM).CanExecRemoveLocation(param));
        }

        #endregion

        #endregion

        #region Methods

        /// <summary>
        /// Builds the working project at "&lt;temp&gt;/&lt;ProjName&gt;.PwdiProj"; for example, the
        /// name "Alpha" gives the file Alpha.PwdiProj in the user's temp folder. Returns null after
        /// showing a message if creation fails.
        /// </summary>
        public Project CreateTempTemplateProject()
        {
            var projectName = ProjName + ".PwdiProj";
            var projectPath = Path.Combine(Path.GetTempPath(), projectName);

            Project project;

            try
            {
                // With a template, the project is copied with copyStandards set and a null
                // document id, so no project document is deleted on the failure paths inside the
                // copy.
                if (Template != null)
                {
                    project = CreateProjectByTemplate(projectPath, null, Template.Project, true, ProjectFolder, AssociatedProjectID);
                    if (project == null)
                        return null;
                }
                else
                {
                    // Without a template, a blank project is created with these options and saved
                    // at once, so the file exists before the folders are added.
                    project = new Project(projectPath)
                    {
                        UseCopyInsteadSymbolicLink = true,
                        UpdateProjectOnOpen = true,
                        SynchronizeFoldersonProjectOpen = false,
                    };
                    project.Save();
                }
            }
            catch (Exception ex)
            {
                ((ILogger)Dms.Provider).WriteError("The exception on attepm to create projectwise share project:" + ex.Message);
                Ump.Provider.MsgBox(
                    LocalizedStrings.Failed_to_create_the_project,
                    LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                    MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }

            // Name and description are set after creation, so they override whatever the template
            // carried.
            project.Name = ProjName;
            project.Description = ProjDescription;

            // With a null document path this only makes sure a working folder exists and adds no
            // file item.
            InitialiseWorkInProgress(project, null);
            // A Standards folder is mapped only when a ProjectWise folder was chosen; a false
            // result returns null before the final Save.
            if(ProjectFolder != null)
                if (!InitialiseStandardsFolder(project, string.Empty, ProjectFolder, false))
                    return null;

            project.CreateProjectAttributeSources();
            // The association is written only when HasConnectedProject is true, which always holds
            // in Connect mode.
            if (HasConnectedProject)
            {
                project.ConnectProjectId = AssociatedProjectID;
                project.ConnectProjectName = AssociatedProjectPath;
            }
            project.Save();

            return project;
        }

        /// <summary>
        /// Creates the destination and writes TempProjectTemplate into its file, then either
        /// publishes the ProjectWise document or stamps the Connect link and creates the share.
        /// TempProjectTemplate must be set beforehand, and in Connect mode so must
        /// ConnectProjectDocument. Returns the destination id, or null after a message.
        /// </summary>
        public string CreateFromTempTemplateProject()
        {
            var projectName = ProjName + ".PwdiProj";
            string projDocId = null;
            var projectFile = "";

            if (StorageType == SourceType.ProjectWise)
            {
                // The document is created in the chosen folder; projectName is passed by ref so
                // the DMS can return the file name it actually used.
                projDocId = Dms.Provider.Document.Create(ProjectFolder, ProjName, ref projectName, ProjDescription);
                if (string.IsNullOrEmpty(projDocId))
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.Failed_to_create_the_project,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
                projectFile = Dms.Provider.DocumentInfo.GetFileName(projDocId);
            }
            else if (StorageType == SourceType.Connect)
            {
                try
                {
                    // Reading these share properties can throw, so failures are caught, logged and
                    // reported instead of escaping.
                    projectFile = ConnectProjectDocument.ApplicationFilePath;
                    projDocId = ConnectProjectDocument.ID;
                }
                catch (Exception ex)
                {
                    ((ILogger)Dms.Provider).WriteError("The exception on attempt to access project information:" + ex.Message);
                    Ump.Provider.MsgBox(
                        LocalizedStrings.Failed_to_create_the_project,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;

                }
            }

            var project = TempProjectTemplate;
            project.Name = ProjName;
            project.Description = ProjDescription;
            project.SaveAs(projectFile);

            // A ProjectWise document id takes this branch; the three calls short-circuit, so the
            // first one that fails skips the rest and the method returns null.
            if (projDocId.IsOdmaid())
            {
                if (!Dms.Provider.Document.SaveLocally(projDocId) ||
                !Dms.Provider.Document.UpdateServerCopy(projDocId) ||
                !Dms.Provider.Document.UnLock(projDocId, true))
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.Failed_to_create_the_project,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
                return projDocId;
            }

            try
            {
                // On the Connect path the project file records the share id and moniker before the
                // share itself is created.
                project.ConnectProjectId = ConnectProjectDocument.ID;
                project.ConnectProjectName = ConnectProjectDocument.Moniker;
                project.Save();

                // Any status other than 200 OK counts as a failure, and its description is
                // appended to the message.
                var statusCode = ConnectProjectDocument.Create();
                if (statusCode != HttpStatusCode.OK)
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.Failed_to_create_the_project + "\n" + statusCode.ToErrorDescription(),
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);

                    return null;
                }
            }
            catch (Exception ex)
            {
                ((ILogger)Dms.Provider).WriteError("The exception on attepm to create projectwise share project:" + ex.Message);
                Ump.Provider.MsgBox(
                    LocalizedStrings.Failed_to_create_the_project,
                    LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                    MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }
            return projDocId;
        }

        /// <summary>
        /// With no argument the current Template's project is used; TempProjectTemplate is replaced
        /// even by null, and the tree is then left empty.
        /// </summary>
        public void ReInitLocations(Project prj=null)
        {
            if (prj == null && Template != null)
                prj = Template.Project;

            TempProjectTemplate = prj;

            _locations.Clear();
            if (prj == null)
                return;

            // The root node wraps TempProjectTemplate, so folders added through the tree modify
            // the project that CreateFromTempTemplateProject later saves.
            var root = new TemplateProjectNodeVM(null, this, TempProjectTemplate)
            {
                IsExpanded = true,
                Name = LocalizedStrings.ProjWiz_FoldersRootCaption
            };

            _locations.Add(root);
        }

        private Project CreateProjectByTemplate(string projectPath, string projectDocId, Project template, bool copyStandards, Folder projectFolder, string shareProjectId)
        {
            // Writes the template to projectPath and loads a new Project from that file, so all
            // later changes land on the copy.
            template.SaveAs(projectPath);
            var project = new Project(projectPath);
            project.Load();
            // If the target share id differs from the template's Connect id, ignoring case, every
            // top-level share-mapped folder is stripped with all its content; for example, "abc"
            // and "ABC" count as the same id, so nothing is removed.
            if (!string.Equals(shareProjectId, project.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
            {
                // ToList takes a snapshot first, because project.Remove alters project.Folders
                // while the loop runs.
                foreach (var folder in project.Folders.Where(f => f.IsProjectShareMapped).ToList())
                {
                    var children = new List<ProjectFolder>();
                    var items = new List<ProjectItem>();
                    folder.CollectChildren(children, items);
                    foreach (var item in items)
                    {
                        project.Remove(item);
                    }

                    foreach (var prjFolder in children)
                    {
                        foreach (var item in prjFolder.Items)
                        {
                            project.Remove(item);
                        }
                        project.Remove(prjFolder);
                    }
                    project.Remove(folder);
                }
            }

            // Without copyStandards the copy is returned as it is; otherwise each
            // ProjectWise-mapped reference folder from the same datasource as projectDocId is
            // copied into projectFolder.
            if (!copyStandards) return project;
            var folders = project.Folders.Where(f => f.FolderRole == FolderRole.ReferenceFolder && 
                f.IsPwMapped &&
                f.MappedRepositoryFolder.RepositoryId.GetDatasource() == projectDocId.GetDatasource())
                .ToList();
            foreach (var f in folders)
            {
                string newId;
                try
                {
                    // An empty id or an exception from the copy shows a message, deletes the
                    // project document when projectDocId is a ProjectWise id, and returns null.
                    newId =
                        Dms.Provider.Folder.CopyFolder(f.MappedRepositoryFolder.RepositoryId,
                            projectFolder.OdmaId);
                    if (string.IsNullOrEmpty(newId))
                    {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                            MessageBoxButton.OK, MessageBoxImage.Hand);

                        if (projectDocId.IsOdmaid())
                        {
                            Dms.Provider.Document.Delete(projectDocId);
                        }
                        return null;
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    if (projectDocId.IsOdmaid())
                    {
                        Dms.Provider.Document.Delete(projectDocId);
                    }
                    return null;
                }

                //Try to assign connect project to copied folder
                var attached = Dms.Provider.Folder.GetConnectedProject(f.MappedRepositoryFolder.RepositoryId);
                // Guid.Empty means the source folder has no linked Connect project, so the link is
                // copied only when one exists.
                if (attached != Guid.Empty)
                    Dms.Provider.Folder.SetConnectedProject(newId, attached);

                // Update monikers of the copied folder contents
                var oldPath = f.MappedRepositoryFolder.RepositoryPath;
                var newPath = Dms.Provider.Folder.GetMoniker(newId);
                f.MappedRepositoryFolder.RepositoryId = newId;
                f.MappedRepositoryFolder.RepositoryPath = newPath;

                var children = new List<ProjectFolder>();
                var items = new List<ProjectItem>();
                f.CollectChildren(children, items);

                foreach (var pwNode in children.Where(child => child.IsPwMapped))
                {
                    var np = pwNode.MappedRepositoryFolder.RepositoryPath.Replace(oldPath, newPath);
                    var id = ((IPathOperations)Dms.Provider).OdmaidFromFolderMoniker(np);
                    // A descendant whose rewritten moniker resolves to no id keeps its old path
                    // and id.
                    if (!string.IsNullOrEmpty(id))
                    {
                        pwNode.MappedRepositoryFolder.RepositoryPath = np;
                        pwNode.MappedRepositoryFolder.RepositoryId = id;
                    }
                }

                foreach (var pwNode in items.Where(i => i.IsPwMapped))
                {
                    var np = pwNode.Document.RepositoryPath.Replace(oldPath, newPath);
                    var id = ((IPathOperations)Dms.Provider).OdmaidFromDocumentMoniker(np);
                    if (!string.IsNullOrEmpty(id))
                    {
                        pwNode.Document.RepositoryPath = np;
                        pwNode.Document.RepositoryId = id;
                    }
                }
            }


            return project;
        }

        /// <summary>
        /// Always makes sure a working folder exists; when a path is given, it also adds a dataset
        /// item that references the file by its network form, both to that folder and to the
        /// project.
        /// </summary>
        private void InitialiseWorkInProgress(Project project, string documentPath)
        {
            var wipFolder = CreateIfNotExist(project, FolderRole.WorkingFolder, "Work in progress");
            if (string.IsNullOrEmpty(documentPath))
                return;
            var fileName = Path.GetFileName(documentPath);
            var networkPath = documentPath.GetNetworkPathFromMappedDrivePath();

            var item =
                new ProjectItem
                {
                    Name = fileName,
                    Phase = Phase.OriginallyIssued,
                    Type = InformationType.Dataset,
                    Document = new RepositoryObjectRef
                    {
                        Repository = new Repository { RepositoryType = RepositoryType.File },
                        RepositoryId = networkPath,
                        RepositoryPath = networkPath,
                        OriginalName = fileName
                    }
                };
            wipFolder.Add(item);
            project.Add(item);
        }

        /// <summary>
        /// Optionally maps a copy of the ProjectWise folder instead of the folder itself, then
        /// points the reference folder at whichever one results. Returns false only when that copy
        /// fails, after deleting the project document if projectDocId is a ProjectWise id.
        /// </summary>
        private bool InitialiseStandardsFolder(Project project, string projectDocId, Folder pwFolder, bool copyStandards)
        {
            var localFolder = pwFolder;
            if (copyStandards)
            {
                var newId = string.Empty;
                try
                {
                    newId = Dms.Provider.Folder.CopyFolder(pwFolder.OdmaId, pwFolder.OdmaId);
                    if (string.IsNullOrEmpty(newId))
                    {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                            LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                            MessageBoxButton.OK, MessageBoxImage.Hand);

                        if (projectDocId.IsOdmaid())
                        {
                            Dms.Provider.Document.Delete(projectDocId);
                        }
                        return false;
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder,
                        LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    if (projectDocId.IsOdmaid())
                    {
                        Dms.Provider.Document.Delete(projectDocId);
                    }
                    return false;
                }
                localFolder = new Folder(newId, Dms.Provider);

                //Try to assign connect project to copied folder
                var attached = Dms.Provider.Folder.GetConnectedProject(pwFolder.OdmaId);
                // The copy inherits the source folder's linked Connect project only when one is
                // set.
                if (attached != Guid.Empty)
                    Dms.Provider.Folder.SetConnectedProject(newId, attached);
            }
            // An existing reference folder is reused and its mapping overwritten;
            // PopulateWithBoundContent and PopulateDmsItems then fill it from the mapped folder.
            var standardsFolder = CreateIfNotExist(project, FolderRole.ReferenceFolder, "Standards");
            standardsFolder.PopulateWithBoundContent = true;
            standardsFolder.MappedRepositoryFolder = new RepositoryObjectRef
            {
                RepositoryId = localFolder.OdmaId,
                Repository = new Repository { RepositoryType = RepositoryType.Folder },
                RepositoryPath = localFolder.Moniker,
                OriginalName = localFolder.Name,
            };

            project.PopulateDmsItems(standardsFolder);
            return true;
        }

        /// <summary>
        /// Matches on role alone, so an existing folder is returned under its own name and the name
        /// argument is used only for a new folder, which is added at the top level of the project.
        /// </summary>
        public ProjectFolder CreateIfNotExist(Project project, FolderRole role, string name)
        {
            var existing = project.Folders.FirstOrDefault(f => f.FolderRole == role);
            if (existing != null) return existing;

            existing = new ProjectFolder
            {
                Name = name,
                FolderRole = role,
                Project = project
            };
            project.Add(existing);
            return existing;
        }
        #endregion
    }
}
