/*
 * Backs a project-creation page: it holds the new project's name, description and storage choice,
 * an optional associated project, and a tree of folder locations. Assigning Template seeds these
 * fields from an existing project document. ReInitLocations then sets TempProjectTemplate and puts
 * a single root node into Locations. The location commands, AddFolder and RemoveFolder all reach
 * the project through that root, so ReInitLocations must run before them.
 * CreateTempTemplateProject builds a project file in the temp directory, and
 * CreateFromTempTemplateProject writes TempProjectTemplate to the chosen destination, which is
 * either a document in a DMS folder or a share document.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Windows;
using DmsApi.Interfaces;
using ProjectWise.Integrations.Common;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;

namespace PwdiProjectPresentation.ProjectEditors
{
    // contains main project properties and project location(s)
    public class ProjectInfoVm : PageContentVmBase
    {
        //folder or share project
        private SolriLia.ProjectDocument _template;
        /// <summary>
        /// Holds the project name as it was before IsShareBased switched on, so that switching back
        /// can restore it.
        /// </summary>
        private string _pwProjName;
        private bool _isShareBased;
        private bool _isPwBased;
        private ProjectShareDocument _projectDocument;
        private DmsApi.Folder _projectFolder;
        /// <summary>
        /// Only consulted when StorageType is not Connect; the HasConnectedProject getter treats
        /// Connect storage as always connected.
        /// </summary>
        private bool _hasConnectedProject;

        private ObservableCollection<BaseTreeNodeVm> _locations = new ObservableCollection<BaseTreeNodeVm>();
        private BaseTreeNodeVm _SelectedLocation = null;

        public ProjectInfoVm()
        {
            // Each command pairs a can-execute predicate with its action; the two location
            // commands are re-queried whenever SelectedLocation changes.
            BrowseAssociatedProj = new RelayCommand(CanExecBrowseAssociatedProj, ExecBrowseAssociatedProj);
            BrowseProjDestination = new RelayCommand(CanExecBrowseProjDestination, ExecBrowseProjDestination);
            AddLocation = new RelayCommand(CanExecAddLocation, ExecAddLocation);
            RemoveLocation = new RelayCommand(CanExecRemoveLocation, ExecRemoveLocation);
        }
        public ProjectBrowserViewModel ProjBrowserVM { get; set; }
        public string ProjName { get; set; }
        public string ProjDescription { get; set; }
        public Project TempProjectTemplate { get; set; }
        /// <summary>
        /// Setting null only stores the value and raises nothing, so the previous name, flags and
        /// associated project stay as they were.
        /// </summary>
        public SolriLia.ProjectDocument Template
        {
            get => _template;
            set
            {
                _template = value;
                if (_template == null)
                    return;
                ProjName = _template.Project.Name;
                // The two flags are set as opposites here, but they are independent fields
                // elsewhere, and StorageType reads only IsPwBased.
                IsPwBased = _template.IsProjectWiseHosted;
                IsShareBased = !_template.IsProjectWiseHosted;
                // Example: a hosted template with an empty ConnectProjectId gives false, while a
                // template that is not hosted always gives true.
                HasConnectedProject = !_template.IsProjectWiseHosted || !string.IsNullOrEmpty(_template.Project.ConnectProjectId);
                AssociatedProjectID = _template.Project.ConnectProjectId;
                AssociatedProjectPath = _template.Project.ConnectProjectName;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsShareBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedProjectPath));
            }
        }

        public RelayCommand BrowseProjDestination { get; set; }
        public RelayCommand BrowseAssociatedProj { get; set; }

        public RelayCommand AddLocation { get; set; }
        public RelayCommand RemoveLocation { get; set; }

        /// <summary>
        /// Every value other than IsPwBased == true maps to Connect, so DestinationPath,
        /// HasConnectedProject and both create methods branch on this one flag.
        /// </summary>
        public SourceType StorageType => IsPwBased ? SourceType.ProjectWise : SourceType.Connect;

        public bool IsShareBased
        {
            get => _isShareBased;
            set
            {
                // Returning early on an unchanged value avoids overwriting _pwProjName with a name
                // that was already replaced by the share moniker.
                if (_isShareBased == value)
                    return;
                _isShareBased = value;
                if (_isShareBased)
                {
                    // Example: ProjName "Alpha" with a share document whose moniker is "M" becomes
                    // "M", and "Alpha" is kept in _pwProjName.
                    _pwProjName = ProjName;
                    if (null != ConnectProjectDocument)
                        ProjName = ConnectProjectDocument.Moniker;
                }
                else
                {
                    // Switching back restores "Alpha" only if a name was saved; otherwise the
                    // current ProjName stays.
                    if (!string.IsNullOrEmpty(_pwProjName))
                        ProjName = _pwProjName;
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsShareBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
            }
        }

        public bool IsPwBased
        {
            get => _isPwBased;
            set
            {
                if (_isPwBased == value)
                    return;
                _isPwBased = value;
                // Changing the flag changes StorageType, which in turn changes the derived
                // HasConnectedProject and DestinationPath, so both are re-announced.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwBased));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
            }
        }
        public ProjectShareDocument ConnectProjectDocument
        {
            get => _projectDocument;
            set
            {
                if (_projectDocument == value)
                    return;
                _projectDocument = value;
                // DestinationPath reads this document for Connect storage, so the binding is
                // refreshed here.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
            }
        }
        public DmsApi.Folder ProjectFolder
        {
            get => _projectFolder;
            set
            {
                if (_projectFolder == value)
                    return;
                _projectFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
            }
        }
        public string DestinationPath
        {
            get
            {
                // The result depends on both the storage type and the matching object being set.
                // For example, with Connect storage but only ProjectFolder set, the result is an
                // empty string.
                if (StorageType == SourceType.Connect && ConnectProjectDocument != null)
                {
                    return ConnectProjectDocument.Moniker;
                }
                if (StorageType == SourceType.ProjectWise && ProjectFolder != null)
                {
                    return ProjectFolder.Moniker;
                }
                return string.Empty;
            }
        }

        public bool HasConnectedProject
        {
            // The setter writes only the backing field, so under Connect storage a false
            // assignment has no visible effect, and callers raise the change notification
            // themselves.
            get => StorageType == SourceType.Connect || _hasConnectedProject;
            set => _hasConnectedProject = value;
        }
        /// <summary>
        /// Both values are written only inside this class: by the Template setter, by the two
        /// browse commands and by nothing else.
        /// </summary>
        public string AssociatedProjectID {  get; private set; }
        public string AssociatedProjectPath { get; private set; }

        /// <summary>
        /// Gets the collection of node view models.
        /// </summary>
        public ObservableCollection<BaseTreeNodeVm> Locations
        {
            get
            {
                return this._locations;
            }
        }

        /// <summary>
        /// Gets or sets the selected location node.
        /// </summary>
        public BaseTreeNodeVm SelectedLocation
        {
            get
            {
                return this._SelectedLocation;
            }
            set
            {
                // Refreshing can-execute is needed because both location commands decide from the
                // node type of the current selection.
                this._SelectedLocation = value;
                this.AddLocation.RaiseCanExecuteChanged();
                this.RemoveLocation.RaiseCanExecuteChanged();
            }
        }

        ////many to many mapping project to environment
        public Mapping ProjectMapping { get; set; }
        public Mapping EnvironmentMapping { get; set; }

        // select project folder or connect project command implementation
        private void ExecBrowseProjDestination(object param)
        {
            // For a folder destination, the picker starts at the current folder's id, or at an
            // empty id when none is set. On OK, it replaces ProjectFolder with the id that was
            // passed back by ref.
            if (this.StorageType == SourceType.ProjectWise)
            {
                var projectDirOdmaId = ProjectFolder?.OdmaId ?? "";
                if (Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowseProjectFolderCmdExecute_Select_folder_for_the_project, true, false, ref projectDirOdmaId, true) == DmsApi.DmsDialogResult.OK)
                {
                    ProjectFolder = new DmsApi.Folder(projectDirOdmaId, Dms.Provider);
                    // The folder name fills ProjName only when the user has not typed one, so an
                    // existing name is never overwritten.
                    if (string.IsNullOrEmpty(ProjName))
                        ProjName = ProjectFolder.Name;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DestinationPath));
                }
            }
            else if (this.StorageType == SourceType.Connect)
            {
                string projectId = "";
                string projectName = "";
                // The chooser fills projectId and projectName by ref and returns true only on
                // confirmation; on cancel, nothing in the view model changes.
                if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0, ref projectId, ref projectName))
                {
                    var doc = new ProjectShareDocument(projectId, projectName);
                    // An existing share document means a project already lives in that project, so
                    // the selection is rejected before any state is touched.
                    if (doc.Exists)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_The_project_is_already_created_here, LocalizedStrings.CreateProjectWindow_Ok_Click_Project_creation_error,
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                    // Choosing a share destination also makes it the associated project, so the id
                    // and path used later by CreateTempTemplateProject match the destination.
                    ConnectProjectDocument = doc;
                    ProjName = projectName;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjName));
                    AssociatedProjectID = projectId;
                    AssociatedProjectPath = projectName;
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
        private void ExecBrowseAssociatedProj(object param)
        {
            string projectId = "";
            string projectName = "";
            // Unlike the destination browse, this records only the associated project and leaves
            // storage, name and destination untouched.
            if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0, ref projectId, ref projectName))
            {
                HasConnectedProject = true;
                AssociatedProjectID = projectId;
                AssociatedProjectPath = projectName;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasConnectedProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedProjectPath));
            }
        }
        private bool CanExecBrowseAssociatedProj(object param)
        {
            return true;
        }

        // remove root folder
        public bool RemoveFolder(ProjectFolder f)
        {
            // Nothing is removed unless the user answers Yes; the return value tells the caller
            // whether the tree changed.
            var res = Ump.Provider.MsgBox("Do you really want to remove location?", "Remove location", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (res == MessageBoxResult.Yes)
            {
                var root = (TemplateProjectNodeVM)Locations[0];
                var folders = new List<ProjectFolder>();
                var items = new List<ProjectItem>();
                // CollectChildren fills the two lists with the descendants of f, which are then
                // detached from the owning project before f itself.
                f.CollectChildren(folders, items);
                foreach (var item in items)
                {
                    f.Project.Remove(item);
                }
                foreach (var folder in folders)
                {
                    // Each collected folder's own Items are removed as well, before the folder
                    // itself is removed.
                    foreach (var item in folder.Items)
                    {
                        f.Project.Remove(item);
                    }
                    f.Project.Remove(folder);
                }
                f.Project.Remove(f);
                // A root location has no ParentFolder, so it is only removed from the project; a
                // nested one is also unlinked from its parent.
                if (f.ParentFolder != null)
                    f.ParentFolder.Remove(f);
                return true;
            }
            return false;
        }
        public ProjectFolder AddFolder(ProjectFolder parent)
        {
            ProjectFolder pfolder = parent;
            // The project comes from the root node built by ReInitLocations, so Locations must
            // already hold that node.
            var prj = ((TemplateProjectNodeVM)Locations[0]).Object as Project;
            // A non-null parent must belong to the project, matched by Id; otherwise the user is
            // told and nothing is created.
            if (pfolder != null && prj.GetAllFolders().FirstOrDefault(fld => fld.Id == pfolder.Id) == null)
            {
                Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project, LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }
            // The new folder is bound to the project for the editor dialog but is attached to the
            // tree only after the dialog returns true.
            var folder = new ProjectFolder { Project = prj };
            var editor = new FolderEditorWindow
            {
                Title = LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                DataContext = new FolderEditorViewModel { Project = prj, ProjectDocument = null, Folder = folder }
            };
            var dr = editor.ShowDialog();
            if (dr != null && dr.Value == true)
            {
                // A null parent makes the folder a top-level location of the project; otherwise it
                // nests under the parent.
                if (pfolder == null)
                    prj.Add(folder);
                else
                    pfolder.Add(folder);
                return folder;
            }
            return null;
        }
        // add root folder
        private void ExecAddLocation(object param)
        {
            // The add action is delegated to the selected node; with nothing selected it falls
            // back to the root node, which needs Locations[0] to exist.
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
                ((TemplateProjectNodeVM)Locations[0]).CreateLocationCmdExec(null);
            }
        }
        private bool CanExecAddLocation(object param)
        {
            if (_SelectedLocation is TemplateProjectNodeVM)
                return true;
            if (_SelectedLocation is TemplateFolderNodeVM)
                return (_SelectedLocation as TemplateFolderNodeVM).CanExecCreateLocation(param);
            // Any selection that is neither a project node nor a folder node disables adding,
            // while an empty selection enables it.
            return _SelectedLocation == null ? true : false;
        }
        // remove root folder
        private void ExecRemoveLocation(object param)
        {
            // Only folder nodes can be removed through this command; the project root and other
            // node types are ignored here and disabled by CanExecRemoveLocation.
            if (_SelectedLocation is TemplateFolderNodeVM)
                (_SelectedLocation as TemplateFolderNodeVM).ExecRemoveLocation(param);
        }
        private bool CanExecRemoveLocation(object param)
        {
            return _SelectedLocation is TemplateFolderNodeVM ? (_SelectedLocation as TemplateFolderNodeVM).CanExecRemoveLocation(param) : false;
        }

        /// <summary>
        /// Builds the working copy in the temp directory, either from Template or as an empty
        /// project. It then applies name, description, standard folders and the associated project,
        /// and saves it. Any failure after the file is created returns null, with no further
        /// cleanup.
        /// </summary>
        public Project CreateTempTemplateProject()
        {
            // Create a new project
            var name = ProjName + ".PwdiProj";
            // Example: ProjName "Bridge" gives "<temp directory>\Bridge.PwdiProj", so a second run
            // with the same name reuses that path.
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), name);
            Project project;
            try
            {
                if (Template != null)
                {
                    // A null projectDocId is passed here, and standards copying is requested with
                    // ProjectFolder as the copy target.
                    project = CreateProjectByTemplate(path, null, Template.Project, true, ProjectFolder, AssociatedProjectID);
                    if (project == null)
                        return null;
                }
                else
                {
                    // A project without a template starts from a fresh file saved at once, so the
                    // later Save calls update an existing file.
                    project = new PwdiProject.Project(path)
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
                ((ILogger)Dms.Provider).WriteError("The exception on attepm to create projectwise share project:" + ex.Message);
                Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                    MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }
            //set file parameters
            project.Name = ProjName;
            // Name and description are applied after creation so they override whatever the
            // template carried.
            project.Description = ProjDescription;

            // With a null document path, this only ensures a working folder exists.
            InitialiseWorkInProgress(project, null);

            // A standards folder is mapped only when a destination folder was chosen; its failure
            // aborts creation with null.
            if (ProjectFolder != null)
            {
                if (!InitialiseStandardsFolder(project, string.Empty, ProjectFolder, false))
                    return null;
            }
            ProjectExtenstions.CreateProjectAttributeSources(project);
            
            // The getter is always true for Connect storage, so the associated id and path are
            // always written in that case.
            if (HasConnectedProject)
            {
                project.ConnectProjectId = AssociatedProjectID;
                project.ConnectProjectName = AssociatedProjectPath;
            }
            project.Save();
            
            return project;
        }
        /// <summary>
        /// Publishes TempProjectTemplate to the destination and returns the resulting document id,
        /// or null after showing an error. TempProjectTemplate must already be set, normally
        /// through ReInitLocations.
        /// </summary>
        public string CreateFromTempTemplateProject()
        {
            var docName = ProjName + ".PwdiProj";
            string docId = null;
            string docFile = "";
            if (StorageType == SourceType.ProjectWise)
            {
                // The document is created inside ProjectFolder; docName is passed by ref, and an
                // empty id means creation failed.
                docId = Dms.Provider.Document.Create(ProjectFolder, ProjName, ref docName, ProjDescription);
                if (string.IsNullOrEmpty(docId))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
                // The project is later saved to this file name, which is where the document's
                // content is written.
                docFile = Dms.Provider.DocumentInfo.GetFileName(docId);
            }
            else if (StorageType == SourceType.Connect)
            {
                try
                {
                    // Reading these properties can throw, so failure is reported as a creation
                    // error instead of escaping.
                    docFile = ConnectProjectDocument.ApplicationFilePath;
                    docId = ConnectProjectDocument.ID;
                }
                catch (Exception ex)
                {
                    ((ILogger)Dms.Provider).WriteError("The exception on attempt to access project information:" + ex.Message);
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
            }
            var project = TempProjectTemplate;
            project.Name = ProjName;
            project.Description = ProjDescription;
            // SaveAs writes the whole in-memory project to the destination file, so edits made in
            // the location tree are included.
            project.SaveAs(docFile);

            // The id's format picks the publishing path: an id this check recognises goes through
            // the DMS document calls, and any other id is treated as a share document.
            if (OdmaidExctenstions.IsOdmaid(docId))
            {
                // The three calls short-circuit in order, so a failed local save skips the server
                // update and the unlock.
                if (!Dms.Provider.Document.SaveLocally(docId) ||
                    !Dms.Provider.Document.UpdateServerCopy(docId) || !Dms.Provider.Document.UnLock(docId, true))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
            }
            else
            {
                try
                {
                    // The share id and moniker are stamped into the project and saved before the
                    // share document is created.
                    project.ConnectProjectId = ConnectProjectDocument.ID;
                    project.ConnectProjectName = ConnectProjectDocument.Moniker;
                    project.Save();
                    // Any status other than OK is shown together with its error description, and
                    // null is returned.
                    HttpStatusCode result = ConnectProjectDocument.Create();
                    if (result != HttpStatusCode.OK)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project + "\n" + result.ToErrorDescription(), LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        return null;
                    }
                }
                catch (Exception ex)
                {
                    ((ILogger)Dms.Provider).WriteError("The exception on attepm to create projectwise share project:" + ex.Message);
                    Ump.Provider.MsgBox(LocalizedStrings.Failed_to_create_the_project, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return null;
                }
            }
            return docId;
        }


        public void ReInitLocations(Project prj = null)
        {
            // Without an argument, the template's project is used; with neither, the tree is
            // simply emptied.
            if (prj == null && Template != null)
                prj = Template.Project;
            TempProjectTemplate = prj;
            // Clearing first means a null project leaves Locations empty, and Locations[0] is then
            // unavailable to the folder methods.
            Locations.Clear();
            if (prj == null)
                return;
            // The single root node wraps TempProjectTemplate and starts expanded; every later
            // location is added beneath it.
            var rootLoc = new TemplateProjectNodeVM(null, this, TempProjectTemplate) { IsExpanded = true, Name = LocalizedStrings.ProjWiz_FoldersRootCaption };
            Locations.Add(rootLoc);
        }
        private Project CreateProjectByTemplate(string projectPath, string projectDocId, PwdiProject.Project template,
            bool copyStandards, DmsApi.Folder projectFolder, string shareProjectId)
        {
            // The template is first written to the new path and reloaded, so the edits below
            // change only the copy and never the template object.
            template.SaveAs(projectPath);
            //remove project share mapped folders
            var project = new PwdiProject.Project(projectPath);
            project.Load();
            // Share-mapped folders are kept only when the template's associated project matches
            // shareProjectId, ignoring case. For example, "ABC" and "abc" keep them, and two null
            // ids also count as equal.
            if (!String.Equals(shareProjectId, project.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
            {
                // ToList takes a snapshot, so the project's folder collection can be changed while
                // looping.
                foreach (var f in project.Folders.Where(f => (f.IsProjectShareMapped)).ToList())
                {
                    var folders = new List<ProjectFolder>();
                    var items = new List<ProjectItem>();
                    f.CollectChildren(folders, items);
                    foreach (var item in items)
                    {
                        project.Remove(item);
                    }
                    foreach (var folder in folders)
                    {
                        foreach (var item in folder.Items)
                        {
                            project.Remove(item);
                        }
                        project.Remove(folder);
                    }
                    project.Remove(f);
                }
            }
            // copy standards
            if (copyStandards)
            {
                // Only standards folders mapped to a repository, whose datasource equals that of
                // projectDocId, are copied under projectFolder.
                foreach (var f in project.Folders.Where(f => f.FolderRole == FolderRole.StandardsFolder && f.IsPwMapped && OdmaidExctenstions.GetDatasource(f.MappedRepositoryFolder.RepositoryId) ==
                    OdmaidExctenstions.GetDatasource(projectDocId)).ToList())
                {
                    string copiedId;
                    try
                    {
                        copiedId = Dms.Provider.Folder.CopyFolder(f.MappedRepositoryFolder.RepositoryId, projectFolder.OdmaId);
                        if (string.IsNullOrEmpty(copiedId))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                            // On a failed copy, a project document already created under an id
                            // this check recognises is deleted before null is returned.
                            if (OdmaidExctenstions.IsOdmaid(projectDocId))
                                Dms.Provider.Document.Delete(projectDocId);
                            return null;
                        }
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                        if (OdmaidExctenstions.IsOdmaid(projectDocId))
                            Dms.Provider.Document.Delete(projectDocId);
                        return null;
                    }
                    //copy connection to standards folder
                    var guid = Dms.Provider.Folder.GetConnectedProject(f.MappedRepositoryFolder.RepositoryId);
                    // An empty Guid means the source folder has no connected project, so there is
                    // nothing to carry over to the copy.
                    if (guid != Guid.Empty)
                    {
                        Dms.Provider.Folder.SetConnectedProject(copiedId, guid);
                    }
                    //replace standards folder in project
                    var srcRoot = f.MappedRepositoryFolder.RepositoryPath;
                    // The copy's moniker becomes the new root that replaces srcRoot in every
                    // descendant path below.
                    var trgRoot = Dms.Provider.Folder.GetMoniker(copiedId);
                    f.MappedRepositoryFolder.RepositoryId = copiedId;
                    f.MappedRepositoryFolder.RepositoryPath = trgRoot;

                    var folders = new List<ProjectFolder>();
                    var items = new List<ProjectItem>();
                    f.CollectChildren(folders, items);
                    // Example: srcRoot "A\Std" and trgRoot "B\Std" turn a child mapped to
                    // "A\Std\Sub" into "B\Std\Sub". The child is remapped only if that new moniker
                    // resolves to a non-empty id.
                    foreach (var chFolder in folders.Where(ffl => ffl.IsPwMapped))
                    {
                        var newPath = chFolder.MappedRepositoryFolder.RepositoryPath.Replace(srcRoot, trgRoot);
                        var newFolder = ((IPathOperations)Dms.Provider).OdmaidFromFolderMoniker(newPath);
                        if (!string.IsNullOrEmpty(newFolder))
                        {
                            chFolder.MappedRepositoryFolder.RepositoryPath = newPath;
                            chFolder.MappedRepositoryFolder.RepositoryId = newFolder;
                        }
                    }
                    // Documents are remapped the same way; an item whose new path resolves to
                    // nothing keeps its old reference.
                    foreach (var item in items.Where(i => i.IsPwMapped))
                    {
                        var newPath = item.Document.RepositoryPath.Replace(srcRoot, trgRoot);
                        var newDocument = ((IPathOperations)Dms.Provider).OdmaidFromDocumentMoniker(newPath);
                        if (!string.IsNullOrEmpty(newDocument))
                        {
                            item.Document.RepositoryPath = newPath;
                            item.Document.RepositoryId = newDocument;
                        }
                    }
                }
            }
            return project;
        }
        private void InitialiseWorkInProgress(Project project, string documentPath)
        {
            // The working folder is ensured even when there is no document to add; an existing one
            // is reused whatever its name.
            var wipFolder = CreateIfNotExist(project, FolderRole.WorkingFolder, "Work in progress");

            if (string.IsNullOrEmpty(documentPath))
                return;

            var wipFile = System.IO.Path.GetFileName(documentPath);
            // A mapped-drive path is converted to its network form and stored as both id and path
            // of a local repository reference.
            var wipPath = documentPath.GetNetworkPathFromMappedDrivePath();
            var wipObj = new ProjectItem
            {
                Name = wipFile,
                Phase = Phase.WorkInProgress,
                Type = InformationType.Document,
                Document = new RepositoryObjectRef
                {
                    Repository = new Repository { RepositoryType = RepositoryType.Local },
                    RepositoryId = wipPath,
                    RepositoryPath = wipPath,
                    OriginalName = wipFile
                }
            };
            // The item is linked both to the folder and to the project's own collection.
            wipFolder.Add(wipObj);
            project.Add(wipObj);
        }
        /// <summary>
        /// Maps the project's standards folder onto pwFolder, or onto a copy of it when
        /// copyStandards is true. It returns false only when that copy fails.
        /// </summary>
        private bool InitialiseStandardsFolder(Project project, string projectDocId, DmsApi.Folder pwFolder, bool copyStandards)
        {
            var folder = pwFolder;

            if (copyStandards)
            {
                string newFolderOdmaId;
                try
                {
                    // The copy is created with pwFolder as both source and target, and an empty id
                    // is treated as failure.
                    newFolderOdmaId = Dms.Provider.Folder.CopyFolder(pwFolder.OdmaId, pwFolder.OdmaId);
                    if (string.IsNullOrEmpty(newFolderOdmaId))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                        if (OdmaidExctenstions.IsOdmaid(projectDocId))
                            Dms.Provider.Document.Delete(projectDocId);
                        return false;
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Cannot_create_copy_of_standards_folder, LocalizedStrings.ProjectBrowserViewModel_NewCmdExecute_Project_Creation,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                    if (OdmaidExctenstions.IsOdmaid(projectDocId))
                        Dms.Provider.Document.Delete(projectDocId);
                    return false;
                }
                folder = new DmsApi.Folder(newFolderOdmaId, Dms.Provider);

                // A connected project on the source folder is copied to the new folder so the copy
                // keeps the same link.
                var guid = Dms.Provider.Folder.GetConnectedProject(pwFolder.OdmaId);
                if (guid != Guid.Empty)
                {
                    Dms.Provider.Folder.SetConnectedProject(newFolderOdmaId, guid);
                }
            }

            // An existing standards folder keeps its name; only its mapping is replaced.
            var standardsFolder = CreateIfNotExist(project, FolderRole.StandardsFolder, "Standards");
            standardsFolder.PopulateWithBoundContent = true;
            standardsFolder.MappedRepositoryFolder = new RepositoryObjectRef
            {
                RepositoryId = folder.OdmaId,
                Repository = new Repository { RepositoryType = RepositoryType.PW },
                RepositoryPath = folder.Moniker,
                OriginalName = folder.Name
            };
            // Populating runs after the mapping is assigned, because the content comes from the
            // mapped folder.
            project.PopulateDmsItems(standardsFolder);
            return true;
        }

        public ProjectFolder CreateIfNotExist(Project project, FolderRole role, string name)
        {
            // The first folder with the role wins. For example, a working folder named "WIP" is
            // returned as is, and the name argument is ignored.
            var folder = project.Folders.FirstOrDefault(f => f.FolderRole == role);
            if (folder != null)
                return folder;
            // A new folder is added at the project's top level, never under another folder.
            folder = new ProjectFolder { Name = name, FolderRole = role, Project = project};
            project.Add(folder);
            return folder;
        }

    }
}
