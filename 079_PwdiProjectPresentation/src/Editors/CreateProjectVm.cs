/*
 * View model behind a project-creation form. It collects the template project, where the new
 * project is hosted (a ProjectWise folder or a Connect share document), an optional standards
 * folder, a local Revit central model and option flags, and exposes derived flags for binding.
 * Browse commands open selection dialogs and store their results through property setters. Each
 * setter raises change notifications for the computed properties that read it, such as
 * CanCreateProject, WarningText and CanCopyHaveStandardsFolder. The ProjectWise and Connect
 * hosting choices exclude each other, and the associated Connect project id and name are filled in
 * from the template, the chosen folder or an explicit pick.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using DmsApi;
using DmsApi.Storage;
using PwdiProject;
using DmsApi.Dialogs;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using SolriLia;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Computed properties have no backing fields and are recalculated on every get, so a setter
    /// that changes one of their inputs must raise their names itself; a new input must be added to
    /// those notification lists or the bound UI goes stale.
    /// </summary>
    public class CreateProjectVm : PropertyObservable
    {
        /// <summary>
        /// Only used as the argument to SelectSource.SelectSourceDlg when the template source is
        /// chosen.
        /// </summary>
        private readonly ProjectBrowserViewModel _pbvm;
        public CreateProjectVm(ProjectBrowserViewModel pbvm)
            : base()
        {
            BrowseTemplateProjectCmd = new RelayCommand(
                BrowseTemplateProjectCmdCanExecute, 
                BrowseTemplateProjectCmdExecute);
            BrowsePwFolderCmd = new RelayCommand(
                BrowsePwFolderCmdCanExecute,
                BrowsePwFolderCmdExecute);
            BrowseLocalCentralFileCmd = new RelayCommand(
                BrowseLocalCentralFileCmdCanExecute,
                BrowseLocalCentralFileCmdExecute);
            BrowseProjectFolderCmd = new RelayCommand(
                BrowseProjectFolderCmdCanExecute, 
                BrowseProjectFolderCmdExecute);
            BrowseConnectProjectCmd = new RelayCommand(
                BrowseConnectProjectCmdCanExecute,
                BrowseConnectProjectCmdExecute);
            BrowsePwConnectProjectCmd = new RelayCommand(
                BrowsePwConnectProjectCmdCanExecute,
                BrowsePwConnectProjectCmdExecute);

            // Copying the standards folder starts switched on; the CanCopyHaveStandardsFolder
            // getter switches it off again when copying is not possible.
            CreateCopyOfStandardsFolder = true;
            
            _pbvm = pbvm;
        }

        /// <summary>
        /// Shows the control (greyed) brush while a Connect document is the host, matching
        /// ReadOnlyProjectName, because the name then comes from the Connect project.
        /// </summary>
        public Brush BgNameBrush
        {
            get
            {
                return _projectDocument != null ? SystemColors.ControlBrush : SystemColors.WindowBrush;
            }
        }

        /// <summary>
        /// Owner window handle passed to every ConnectClient.ChooseProject dialog.
        /// </summary>
        public IntPtr WindowHnd { get; set; }

        #region Template
        ProjectDocument _template;
        public ProjectDocument Template
        {
            get
            {
                return _template;
            }
            set
            {
                // The reference equality check skips reassignment and the whole notification list
                // when the same template is set again.
                if (_template == value)
                    return;

                _template = value;
                // A new or cleared template resets CreateDefaultLocations; that option is only
                // offered while CanCreateDefaultLocations (Template != null) holds.
                CreateDefaultLocations = false;
                
                OnPropertyChanged(PropertySupport.ExtractPropertyName( () => Template));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateDefaultLocations));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TemplateMoniker));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveStandardsFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCopyHaveStandardsFolder));                
            }
        }

        public string TemplateMoniker
        {
            get
            {
                // Any exception while reading Template.Document.Moniker is swallowed and gives an
                // empty string, so binding to this property never throws.
                try
                {
                    return Template != null ? Template.Document.Moniker : "";
                }
                catch
                {
                    return "";
                }
            }
        }
        #endregion Template

        #region ProjectWise Project data
        
        string _projectName;
        public string ProjectName
        {
            get { return _projectName; }
            set
            {
                // Unlike the other setters there is no equality check, so every assignment raises
                // all four notifications, even when the value is unchanged.
                _projectName = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectName));
            }
        }

        public string ProjectFilename
        {
            // Plain concatenation: ProjectName "Bridge" gives "Bridge.PwdiProj", and a null
            // ProjectName gives ".PwdiProj" because C# concatenation treats null as empty.
            get { return ProjectName + ".PwdiProj"; }
        }

        public string Description { get; set; }

        Folder _projectFolder;
        public Folder ProjectFolder
        {
            get { return _projectFolder; }
            set
            {
                if (_projectFolder == value)
                    return;

                _projectFolder = value;
                // Clears the Connect document field directly rather than through its setter, so
                // hosting is either a ProjectWise folder or Connect and never both;
                // ConnectProjectDocument is notified below instead.
                _projectDocument = null;
                
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectFolderMoniker));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCopyHaveStandardsFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ReadOnlyProjectName));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectProjectDocument));
            }
        }

        ProjectShareDocument _projectDocument;
        public ProjectShareDocument ConnectProjectDocument
        {
            get { return _projectDocument; }
            set
            {
                if (_projectDocument == value)
                    return;
                
                _projectDocument = value;
                // Mirror of the ProjectFolder setter: choosing a Connect host drops any
                // ProjectWise folder, and ProjectFolder is notified so its moniker empties.
                _projectFolder = null;
                
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectFolderMoniker));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCopyHaveStandardsFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ReadOnlyProjectName));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ConnectProjectDocument));
            }
        }

        /// <summary>
        /// Complement of ReadOnlyProjectName; both depend only on whether a Connect document is the
        /// host.
        /// </summary>
        public bool NotReadOnlyProjectName
        {
            get { return _projectDocument == null; }
        }
        public bool ReadOnlyProjectName
        {
            get
            {
                return _projectDocument != null;
            }
        }

        /// <summary>
        /// ConnectHosted and ProjectWiseHosted read the two exclusive hosting fields; both are
        /// false before any host is chosen.
        /// </summary>
        public bool ConnectHosted
        {
            get { return _projectDocument != null; }
        }
        
        public bool ProjectWiseHosted
        {
            get { return _projectFolder != null; }
        }

        public string ProjectFolderMoniker
        {
            get
            {
                return ProjectFolder == null ? "" : ProjectFolder.Moniker;
            }
        }
        #endregion ProjectWise Project data

        #region Standards folder 
        Folder _pwFolder;
        /// <summary>
        /// Folder to include as the project's standards folder, chosen through BrowsePwFolderCmd
        /// and cleared when the template already defines a standards folder or when an empty
        /// project is requested.
        /// </summary>
        public Folder PwFolder
        {
            get { return _pwFolder; }
            set
            {
                if (_pwFolder == value)
                    return;
                
                _pwFolder = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => PwFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FolderMoniker));                
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveStandardsFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCopyHaveStandardsFolder));
            }
        }

        public bool HaveStandardsFolder
        {
            get { return PwFolder != null; }
        }

        /// <summary>
        /// The getter has side effects. In the failing cases (no standards folder, folder equals
        /// the project folder, different datasource, template standards mapped elsewhere) it also
        /// sets CreateCopyOfStandardsFolder to false, which raises that property's notification.
        /// The Connect-hosted case returns false but leaves the flag untouched.
        /// </summary>
        public bool CanCopyHaveStandardsFolder
        {
            get
            {
                if (!HaveStandardsFolder)
                {
                    CreateCopyOfStandardsFolder = false;
                    return false;
                }

                if (ConnectProjectDocument != null)
                    return false;

                // With a standards folder but no ProjectWise host yet, nothing can be compared, so
                // copying is allowed.
                if (ProjectFolder == null)
                    return true;

                // Every later check compares against this datasource; for example, a project
                // folder in datasource A and a standards folder in B disables copying.
                var projectDataSource = ProjectFolder.OdmaId.GetDatasource();

                if (PwFolder != null)
                {
                    // An equal OdmaId means the standards folder is the project folder itself,
                    // which also drives WarningText's fourth message.
                    if (ProjectFolder.OdmaId == PwFolder.OdmaId || PwFolder.OdmaId.GetDatasource() != projectDataSource)
                    {
                        CreateCopyOfStandardsFolder = false;
                        return false;
                    }
                }

                if (Template != null && Template.Project != null)
                {
                    // All returns true on an empty sequence, so a template without PW-mapped
                    // standards folders passes this check.
                    if (
                        !Template.Project.Folders.Where(f => f.FolderRole == FolderRole.StandardsFolder && f.IsPwMapped).
                            All(f => f.MappedRepositoryFolder.RepositoryId.GetDatasource() == projectDataSource))
                    {
                        CreateCopyOfStandardsFolder = false;
                        return false;
                    }
                }

                return true;
            }
        }

        public string FolderMoniker
        {
            get
            {
                return PwFolder == null ? "" : PwFolder.Moniker;
            }
        }

        #endregion Standards Folder

        #region Options

        private bool _createEmptyProject;
        public bool CreateEmptyProject
        {
            get { return _createEmptyProject; }
            set
            {
                if (value == _createEmptyProject) return;
                _createEmptyProject = value;
                // Switching to an empty project clears template, standards folder and working
                // document through their setters, so their own notifications fire. Switching back
                // restores none of them.
                if (_createEmptyProject)
                {
                    Template = null;
                    PwFolder = null;
                    WorkingDocument = null;
                }

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));

                // The template, standards folder and central model browse commands all test
                // CreateEmptyProject in CanExecute, so they must be re-queried here.
                BrowseTemplateProjectCmd.RaiseCanExecuteChanged();
                BrowsePwFolderCmd.RaiseCanExecuteChanged();
                BrowseLocalCentralFileCmd.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Plain auto-property with no change notification; only the Template setter writes it in
        /// this class.
        /// </summary>
        public bool CreateDefaultLocations { get; set; }

        private bool _createCopyOfStandardsFolder;
        public bool CreateCopyOfStandardsFolder
        {
            get { return _createCopyOfStandardsFolder; }
            set
            {
                if (value == _createCopyOfStandardsFolder) return;
                _createCopyOfStandardsFolder = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CreateCopyOfStandardsFolder));
            }
        }

        public bool CanCreateDefaultLocations
        {
            get { return Template != null; }
        }

        private string _workingDocument;
        /// <summary>
        /// Local path of the chosen .rvt central model, or null when none is chosen or an empty
        /// project is requested.
        /// </summary>
        public string WorkingDocument
        {
            get { return _workingDocument; }
            set
            {
                if (_workingDocument == value) return;
                _workingDocument = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WorkingDocument));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
            }
        }
        #endregion Options

        #region Commands

        public RelayCommand BrowseTemplateProjectCmd { get; set; }
        public RelayCommand BrowsePwFolderCmd { get; set; }
        public RelayCommand BrowseConnectProjectCmd { get; set; }
        public RelayCommand BrowseLocalCentralFileCmd { get; set; }
        public RelayCommand BrowseProjectFolderCmd { get; set; }
        public RelayCommand BrowsePwConnectProjectCmd { get; set; }

        /// <summary>
        /// Lets the user pick a template from ProjectWise or Connect, loads it into Template, and
        /// then reconciles the standards folder and the associated Connect project with it.
        /// </summary>
        public void BrowseTemplateProjectCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // A Connect-hosted project always takes its template from ProjectWise without
                // asking. Otherwise the user chooses, and a null choice matches neither branch, so
                // only the reconciliation below runs on any earlier template.
                SourceType? sourceType = SourceType.ProjectWise;

                if (!ConnectHosted)
                    sourceType = SelectSource.SelectSourceDlg(_pbvm);

                if (sourceType == SourceType.ProjectWise)
                {
                    var dlg = new SelectDocumentDialog(PwdiProjectPresentationDms.Dms.Provider)
                    {
                        MultipleSelection = false,
                    };
                    ((IntegrationDialogBase)dlg).AllowLocal = false;
                    dlg.AllowDSSwitch = true;
                    // With the extension inserted this yields the pattern "*.PwdiProj
                    // |*.PwdiProj||".
                    dlg.Filter = String.Format("*{0} |*{0}||", ".PwdiProj");
                    dlg.ReadOnly = true;
                    ((IntegrationDialogBase)dlg).Title = LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Select_template_project;
                    
                    if (((IntegrationDialogBase)dlg).ShowDialog() != DmsDialogResult.OK)
                        return;

                    try
                    {
                        // Only the first odmaid is read because MultipleSelection is off. The
                        // local copy is updated (made writable) before the document is parsed.
                        var projectDoc = DmsDocument.FromOdmaid(PwdiProjectPresentationDms.Dms.Provider, dlg.SelectedOdmaids[0]);
                        projectDoc.UpdateLocalCopy(UpdateDocumentFlags.MakeWritable);

                        var pwProjectDoc = new PwProjectDocument(projectDoc);

                        var templateDoc = new ProjectDocument(pwProjectDoc);
                        // An empty LoadedVersion means the file did not parse as a project;
                        // Template keeps its previous value.
                        if (String.IsNullOrEmpty(templateDoc.Project.LoadedVersion))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.SelectedDocumentIsNotProject, LocalizedStrings.Error,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }

                        Template = templateDoc;
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.SelectedDocumentIsNotProject, LocalizedStrings.Error,
                                MessageBoxButton.OK, MessageBoxImage.Error); 
                    }
                }

                // Connect branch: the chosen project must have its share document, which is
                // downloaded locally before parsing.
                if (sourceType == SourceType.Connect)
                {
                    var projectId = "";
                    var projectName = "";

                    if (
                        ConnectClient.ConnectClient.Instance.ChooseProject(
                            LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Select_template_project, 0,
                            ref projectId, ref projectName, WindowHnd))
                    {
                        try
                        {
                            var projectShareDoc = new ProjectShareDocument(projectId, null);
                            System.Net.HttpStatusCode res;
                            // A false result with status OK means the project document does not
                            // exist in the chosen project; any other status is shown with its HTTP
                            // error description.
                            if (!projectShareDoc.GetExist(out res))
                            {
                                if (res == System.Net.HttpStatusCode.OK)
                                    Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_NotFound,
                                                        LocalizedStrings.Error, MessageBoxButton.OK,
                                                        MessageBoxImage.Error);
                                else
                                    Ump.Provider.MsgBox(
                                        LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ +
                                        "\n" + ErrorUtils.ToErrorDescription(res, LocalizedStrings.Project),
                                        LocalizedStrings.Error,
                                        MessageBoxButton.OK, MessageBoxImage.Error);

                                return;
                            }

                            var updateRes = projectShareDoc.UpdateLocalCopy();
                            if (updateRes != System.Net.HttpStatusCode.OK)
                            {
                                Ump.Provider.MsgBox(
                                    LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ +
                                    "\n" + ErrorUtils.ToErrorDescription(updateRes, LocalizedStrings.Project),
                                    LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            var templateDoc = new ProjectDocument(projectShareDoc);
                            
                            // The exception lands in the catch below, so a bad format is reported
                            // as a corrupted project and Template stays unchanged.
                            if (String.IsNullOrEmpty(templateDoc.Project.LoadedVersion))
                                throw new NotSupportedException("Incorrect project format");

                            Template = templateDoc;
                        }
                        catch
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted,
                                                LocalizedStrings.Error,
                                                MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }

                // Runs whenever a template is set, including one kept from an earlier run when
                // this selection was cancelled or failed.
                if (Template != null)
                {
                    try
                    {
                        // A template that defines its own standards folder replaces the separately
                        // chosen one; BrowsePwFolderCmdCanExecute then returns false, re-queried
                        // below.
                        if (Template.Project.Folders.Any(f => f.FolderRole == PwdiProject.FolderRole.StandardsFolder))
                        {
                            PwFolder = null;
                            BrowseProjectFolderCmd.RaiseCanExecuteChanged();
                        }

                        // For ProjectWise hosting an empty Connect id simply adopts the
                        // template's; a different id (compared ignoring case) is replaced only if
                        // the user answers Yes.
                        if (!ConnectHosted)
                        {
                            //check connect project correspondance
                            if (String.IsNullOrEmpty(ProjectWiseProjectID))
                            {
                                ProjectWiseProjectID = Template.Project.ConnectProjectId;
                                ProjectWiseProjectName = Template.Project.ConnectProjectName;
                                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
                                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
                            }
                            else
                            {
                                if (
                                    !String.IsNullOrEmpty(Template.Project.ConnectProjectId) &&
                                    !String.Equals(ProjectWiseProjectID, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase) &&
                                    MessageBoxResult.Yes ==
                                    Ump.Provider.MsgBox(
                                        LocalizedStrings.
                                            CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_ProjectWise_project_of_Template_differs,
                                        LocalizedStrings.
                                            CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header,
                                        MessageBoxButton.YesNo, MessageBoxImage.Question))
                                {

                                    ProjectWiseProjectID = Template.Project.ConnectProjectId;
                                    ProjectWiseProjectName = Template.Project.ConnectProjectName;

                                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
                                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
                                }

                            }
                        }
                        else
                        {
                            // For Connect hosting the id is fixed by the chosen Connect project,
                            // so a mismatch is only reported.
                            if (!String.IsNullOrEmpty(Template.Project.ConnectProjectId) &&
                                !String.Equals(ProjectWiseProjectID, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
                                Ump.Provider.MsgBox(
                                    LocalizedStrings.
                                        CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_ProjectWise_project_of_Template_differs_info,
                                    LocalizedStrings.
                                        CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header,
                                    MessageBoxButton.OK, MessageBoxImage.Information);
                        }

                                               
                        BrowsePwFolderCmd.RaiseCanExecuteChanged();
                    }
                    catch
                    {
                            Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Failed_to_retrieve_info, LocalizedStrings.Error,
                                                MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
        }

        public bool BrowseTemplateProjectCmdCanExecute(object parameter)
        {
            return !CreateEmptyProject;
        }
        
        public void BrowsePwFolderCmdExecute(object parameter)
        {
            // Used both ways: it seeds the folder dialog with the current selection, and on OK it
            // holds the chosen folder's odmaid.
            String prevFolderOdmaid = PwFolder != null ? PwFolder.OdmaId : "";

            if (PwdiProjectPresentationDms.Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowsePwFolderCmdExecute_Include_folder_to_the_project,
                true, false, ref prevFolderOdmaid) != DmsDialogResult.OK)
                return;

            PwFolder = new Folder(prevFolderOdmaid, PwdiProjectPresentationDms.Dms.Provider);
            // The standards folder also sets the associated Connect project when it is a
            // ProjectWise project folder linked to one.
            SetConnectProjectByFolder(PwFolder.OdmaId);
        }

        public bool BrowsePwFolderCmdCanExecute(object parameter)
        {
            if (CreateEmptyProject)
                return false;

            // Disabled for empty projects and for templates that already contain a standards
            // folder.
            return Template == null || !Template.Project.Folders.Any(f => f.FolderRole == PwdiProject.FolderRole.StandardsFolder); 
        }
        
        /// <summary>
        /// Plain auto-properties with no notification of their own; each writer raises both names
        /// after assigning.
        /// </summary>
        public String ProjectWiseProjectName { get; set; }
        public String ProjectWiseProjectID { get; set; }
        
        public void BrowsePwConnectProjectCmdExecute(object parameter)
        {
            var projectId = "";
            var projectName = "";

            if (!ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0,
                                                                ref projectId, ref projectName, WindowHnd))
                return;

            // A template whose ConnectProjectId differs from the pick (case-insensitive, and a
            // null template id also differs) needs confirmation; answering No keeps the old id and
            // name.
            if (Template != null && !String.Equals(projectId, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase) 
                && MessageBoxResult.No ==
                                    Ump.Provider.MsgBox(
                                        LocalizedStrings.
                                            CreateProjectVm_BrowseConnectProjectCmdExecute_Chosen_ProjectWise_project_differs_from_associated_of_Template,
                                        LocalizedStrings.
                                            CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header,
                                        MessageBoxButton.YesNo, MessageBoxImage.Question))
                return;
                    
                   
            //new projectid
            ProjectWiseProjectID = projectId;
            ProjectWiseProjectName = projectName;

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
        }

        public bool BrowsePwConnectProjectCmdCanExecute(object parameter)
        {
            // A Connect-hosted project gets its id from the host, so choosing another is disabled.
            return !ConnectHosted;
        }

        public void BrowseLocalCentralFileCmdExecute(object parameter)
        {
            // The filter pairs the localized label with "*.rvt", so only Revit project files are
            // listed.
            var dlg = new Microsoft.Win32.OpenFileDialog { Multiselect = false,
                                                Title = LocalizedStrings.CreateProjectVm_BrowseLocalCentralFileCmdExecute_Select_central_model_document,
                                                              Filter = LocalizedStrings.CreateProjectVm_BrowseLocalCentralFileCmdExecute_Revit_Projects + "|*.rvt" };

            // ShowDialog returns bool?, and comparing with true treats both cancel and null as no
            // selection.
            if (dlg.ShowDialog() == true)
                WorkingDocument = dlg.FileName;
        }

        public bool BrowseLocalCentralFileCmdCanExecute(object parameter)
        {
            return !CreateEmptyProject;
        }

        /// <summary>
        /// Makes a Connect project the host: its share document becomes ConnectProjectDocument and
        /// its name the fixed project name.
        /// </summary>
        public void BrowseConnectProjectCmdExecute(object parameter)
        {
            var projectId = "";
            var projectName = "";

            if (!ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 0,
                                                                ref projectId, ref projectName, WindowHnd))
                return;

            var doc = new ProjectShareDocument(projectId, projectName);
            // An existing share document means a project was already created in that Connect
            // project, so it is refused and nothing changes.
            if (doc.Exists)
            {
                Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_The_project_is_already_created_here, LocalizedStrings.CreateProjectWindow_Ok_Click_Project_creation_error,
                                   MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // This setter clears ProjectFolder, and the name field turns read-only because
            // ConnectProjectDocument is now set.
            ConnectProjectDocument = doc;
            ProjectName = projectName;
            ProjectWiseProjectID = projectId;
            ProjectWiseProjectName = projectName;

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
        }

        public bool BrowseConnectProjectCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Sets the Connect project id and name from a ProjectWise folder: a project folder linked
        /// to a Connect project gives that project, any other folder clears both; Connect-hosted
        /// projects keep theirs.
        /// </summary>
        private void SetConnectProjectByFolder(String folderOdmaid)
        {
            if (ConnectHosted)
                return;
            
            Guid projectId = Guid.Empty;
            if (PwdiProjectPresentationDms.Dms.Provider.Folder.IsProject(folderOdmaid))
            {
                projectId = PwdiProjectPresentationDms.Dms.Provider.Folder.GetConnectedProject(folderOdmaid);
            }

            if (projectId != Guid.Empty)
            {
                // Guid.ToString uses the hyphenated "D" format, for example
                // "0f8fad5b-d9cb-469f-a165-70867728950e".
                ProjectWiseProjectID = projectId.ToString();
                ProjectWiseProjectName = ConnectClient.ConnectClient.Instance.GetProjectInfo(ProjectWiseProjectID).Name;

            }
            else
            {
                ProjectWiseProjectID = "";
                ProjectWiseProjectName = "";

            }

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
        }

        /// <summary>
        /// Chooses the ProjectWise folder that hosts the new project; via the ProjectFolder setter
        /// this drops any Connect host.
        /// </summary>
        public void BrowseProjectFolderCmdExecute(object parameter)
        {
            String prevFolderOdmaid = ProjectFolder != null ? ProjectFolder.OdmaId : "";

            if (PwdiProjectPresentationDms.Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowseProjectFolderCmdExecute_Select_folder_for_the_project,
                                                 true, false, ref prevFolderOdmaid) != DmsDialogResult.OK) 
                return;

            ProjectFolder = new Folder(prevFolderOdmaid, PwdiProjectPresentationDms.Dms.Provider);
            // The folder name becomes the project name only when none is entered yet, so a typed
            // name is kept.
            if (String.IsNullOrEmpty(ProjectName))
                ProjectName = ProjectFolder.Name;
        }

        public bool BrowseProjectFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        #endregion Commands

        /// <summary>
        /// A whitespace-only name fails: "  " trims to length 0. A host of either kind is also
        /// required.
        /// </summary>
        public bool CanCreateProject
        {
            get
            {
                if (ProjectName == null) return false;
                if (ProjectName.Trim().Length == 0) return false;

                return ProjectFolder != null || ConnectProjectDocument != null;
            }
        }

        /// <summary>
        /// Joins one localized message per unmet condition into a single text; HaveWarning and the
        /// setters' notifications depend on it.
        /// </summary>
        public String WarningText
        {
            get
            {
                String warning = "";

                if (String.IsNullOrEmpty(ProjectName))
                    warning += LocalizedStrings.CreateProjectVm_WarningText_1;
                if (ProjectFolder == null && ConnectProjectDocument == null)
                    warning += LocalizedStrings.CreateProjectVm_WarningText_2;
               
                // Flags copying the standards folder into the same folder that hosts the project.
                if (ProjectFolder != null && PwFolder != null && ProjectFolder.OdmaId == PwFolder.OdmaId && CreateCopyOfStandardsFolder)
                    warning += LocalizedStrings.CreateProjectVm_WarningText_4;

                // A trailing CRLF, if the last message has one, is cut so the text ends without an
                // empty line.
                if (warning.EndsWith("\r\n"))
                    warning = warning.Remove(warning.Length - 2);

                return warning;
            }
        }

        /// <summary>
        /// Recomputes WarningText on every read, so it needs the same notifications as WarningText.
        /// </summary>
        public bool HaveWarning
        {
            get { return !String.IsNullOrEmpty(WarningText); }
        }
    }
}
