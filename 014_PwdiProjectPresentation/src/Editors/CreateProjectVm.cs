/*
 * View model behind a create-project form. It collects a template project, one project location,
 * an optional included folder, a local working document and an associated ProjectWise project ID
 * and name. The location is either a repository folder (ProjectFolder) or a Connect project
 * document (ConnectProjectDocument), and each setter clears the other's backing field so only one
 * is held at a time. The Browse commands open pickers and assign these properties. Each setter
 * raises change notifications for the computed properties that read it (CanCreateProject,
 * WarningText, HaveWarning and others) so bound controls re-query them. Reading
 * CanCopyHaveStandardsFolder can also reset CreateCopyOfStandardsFolder to false.
 */
using Bentley.Connect.WebSdk.Client.StorageObjects.ISharedFiles;
using DmsApi;
using DmsApi.Dialogs;
using DmsApi.Storage;
using Microsoft.Win32;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;

using SolriLia;
using PwdiProjectPresentationDms;
using PwdiProjectPresentationDms.Dialogs;
using System;
using System.Linq;
using System.Net;
using System.Windows;
using System.Windows.Media;
using PwdiProjectPresentation.ConnectClient;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Notifications name their property through PropertySupport.ExtractPropertyName on a lambda,
    /// so renaming a property keeps its notification string in step.
    /// </summary>
    public class CreateProjectVm : PropertyObservable
    {
        /// <summary>
        /// Used only as the owner argument to SelectSource.SelectSourceDlg when asking where a
        /// template comes from.
        /// </summary>
        private ProjectBrowserViewModel _pbvm;

        /// <summary>
        /// Each command pairs a CanExecute predicate with its Execute handler.
        /// CreateCopyOfStandardsFolder starts true, but any read of CanCopyHaveStandardsFolder
        /// while PwFolder is null sets it back to false.
        /// </summary>
        public CreateProjectVm(ProjectBrowserViewModel pbvm)
        {
            BrowseTemplateProjectCmd = new RelayCommand(BrowseTemplateProjectCmdCanExecute, BrowseTemplateProjectCmdExecute);
            BrowsePwFolderCmd = new RelayCommand(BrowsePwFolderCmdCanExecute, BrowsePwFolderCmdExecute);
            BrowseLocalCentralFileCmd = new RelayCommand(BrowseLocalCentralFileCmdCanExecute, BrowseLocalCentralFileCmdExecute);
            BrowseProjectFolderCmd = new RelayCommand(BrowseProjectFolderCmdCanExecute, BrowseProjectFolderCmdExecute);
            BrowseConnectProjectCmd = new RelayCommand(BrowseConnectProjectCmdCanExecute, BrowseConnectProjectCmdExecute);
            BrowsePwConnectProjectCmd = new RelayCommand(BrowsePwConnectProjectCmdCanExecute, BrowsePwConnectProjectCmdExecute);

            CreateCopyOfStandardsFolder = true;

            _pbvm = pbvm;
        }


        /// <summary>
        /// Uses the control colour once a Connect project document is chosen, because ProjectName
        /// then comes from that project and is read-only.
        /// </summary>
        public Brush BgNameBrush => _projectDocument == null ? SystemColors.WindowBrush : SystemColors.ControlBrush;

    
        /// <summary>
        /// Passed as the window handle to every ConnectClient.ChooseProject call in this class.
        /// </summary>
        public IntPtr WindowHnd { get; set; }



        private ProjectDocument _template = null;
        /// <summary>
        /// Any change, including to null, resets CreateDefaultLocations to false and re-notifies
        /// every property derived from the template, so the choice must be made again for each
        /// template.
        /// </summary>
        public ProjectDocument Template
        {
            get { return _template; }
            set
            {
                if (_template != value)
                {
                    _template = value;
                    CreateDefaultLocations = false;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Template));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateDefaultLocations));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TemplateMoniker));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveStandardsFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCopyHaveStandardsFolder));
                }
            }
        }

        

        /// <summary>
        /// Any exception while reading the template document's moniker yields an empty string, so a
        /// broken template cannot make the binding throw.
        /// </summary>
        public string TemplateMoniker
        {
            get
            {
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

        private string _projectName = null;
        /// <summary>
        /// There is no equality check, so every assignment raises all four notifications, even when
        /// the value is unchanged.
        /// </summary>
        public string ProjectName
        {
            get { return _projectName; }
            set
            {
                _projectName = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectName));
            }
        }

        /// <summary>
        /// For example, "Tower" gives "Tower.PwdiProj". A null name gives ".PwdiProj", because
        /// string concatenation treats null as empty.
        /// </summary>
        public string ProjectFilename => ProjectName + ".PwdiProj";
       
        

        public string Description { get; set; } = null;

        private Folder _projectFolder;
        /// <summary>
        /// Picking a folder clears the Connect document through its field, not its setter. That is
        /// why ConnectProjectDocument and ReadOnlyProjectName are notified here by hand.
        /// </summary>
        public Folder ProjectFolder
        {
            get { return _projectFolder; }
            set
            {
                if (_projectFolder != value)
                {
                    _projectFolder = value;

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
        }


        ProjectShareDocument _projectDocument;
        /// <summary>
        /// Mirror of ProjectFolder: a Connect document clears the folder field and raises the same
        /// set of notifications, so at most one location is held.
        /// </summary>
        public ProjectShareDocument ConnectProjectDocument
        {
            get { return _projectDocument; }
            set
            {
                if (_projectDocument != value)
                {
                    _projectDocument = value;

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
        }


        /// <summary>
        /// The two flags are always complementary, but only ReadOnlyProjectName is notified by the
        /// location setters.
        /// </summary>
        public bool NotReadOnlyProjectName => _projectDocument == null;
        public bool ReadOnlyProjectName => _projectDocument != null;

        /// <summary>
        /// At most one of these is true, because each location setter clears the other's field.
        /// Both are false until a location is chosen.
        /// </summary>
        public bool ConnectHosted { get => _projectDocument != null; }
        public bool ProjectWiseHosted { get => _projectFolder != null; }



        /// <summary>
        /// Empty string rather than null when no folder is chosen, so the bound text shows nothing.
        /// </summary>
        public string ProjectFolderMoniker => ProjectFolder == null ? "" : ProjectFolder.Moniker;

        private Folder _pwFolder = null;
        /// <summary>
        /// Folder chosen through BrowsePwFolderCmd. HaveStandardsFolder and the copy checks treat
        /// it as the standards folder.
        /// </summary>
        public Folder PwFolder
        {
            get { return _pwFolder; }
            set
            {
                if (_pwFolder != value)
                {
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
        }

        /// <summary>
        /// True exactly when PwFolder is set. Standards folders that come from the template are not
        /// counted here.
        /// </summary>
        public bool HaveStandardsFolder
        {
            get
            {
                if (PwFolder != null)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Getter with a side effect: several failing branches also set CreateCopyOfStandardsFolder
        /// to false. The Connect-hosted branch returns false without clearing it. With no
        /// ProjectFolder yet, copying is allowed. Example: ProjectFolder and PwFolder are different
        /// folders in one datasource, and the template's mapped standards folders are in that
        /// datasource too, so the result is true; if PwFolder sat in another datasource, the result
        /// would be false and the flag cleared.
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

                if (ProjectFolder == null)
                    return true;

                // Datasource part of the project folder's ODMA ID, compared below against the
                // included folder and the template's mapped standards folders.
                string projectDataSource = ProjectFolder.OdmaId.GetDatasource();

                if (PwFolder != null)
                {
                    // Copying a folder into itself, or across datasources, is refused.
                    if (ProjectFolder.OdmaId == PwFolder.OdmaId || PwFolder.OdmaId.GetDatasource() != projectDataSource)
                    {
                        CreateCopyOfStandardsFolder = false;
                        return false;
                    }
                }

                // All returns true on an empty sequence, so a template with no repository-mapped
                // standards folder passes this check.
                if (Template != null && Template.Project != null && !Template.Project.Folders.Where(f => f.FolderRole == FolderRole.StandardsFolder && f.IsPwMapped).All(f => f.MappedRepositoryFolder.RepositoryId.GetDatasource() == projectDataSource))
                {
                    CreateCopyOfStandardsFolder = false;
                    return false;
                }

                return true;
            }
        }


        /// <summary>
        /// Empty string when no included folder is set, matching ProjectFolderMoniker.
        /// </summary>
        public string FolderMoniker => PwFolder == null ? "" : PwFolder.Moniker;

        private bool _createEmptyProject = false;
        /// <summary>
        /// Turning the flag on clears Template, PwFolder and WorkingDocument through their setters,
        /// so their own notifications fire too. Turning it off restores nothing. The three commands
        /// whose CanExecute reads this flag are told to re-query.
        /// </summary>
        public bool CreateEmptyProject
        {
            get { return _createEmptyProject; }
            set
            {
                if (value != _createEmptyProject)
                {
                    _createEmptyProject = value;
                    if (_createEmptyProject)
                    {
                        Template = null;
                        PwFolder = null;
                        WorkingDocument = null;
                    }
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                    BrowseTemplateProjectCmd.RaiseCanExecuteChanged();
                    BrowsePwFolderCmd.RaiseCanExecuteChanged();
                    BrowseLocalCentralFileCmd.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Plain auto-property with no notification. The Template setter resets it to false.
        /// </summary>
        public bool CreateDefaultLocations { get; set; }

        private bool _createCopyOfStandardsFolder;
        /// <summary>
        /// Stays false after CanCopyHaveStandardsFolder has cleared it; the user must tick it
        /// again.
        /// </summary>
        public bool CreateCopyOfStandardsFolder
        {
            get { return _createCopyOfStandardsFolder; }
            set
            {
                if (value != _createCopyOfStandardsFolder)
                {
                    _createCopyOfStandardsFolder = value;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CreateCopyOfStandardsFolder));
                }
            }
        }

        /// <summary>
        /// Default locations can only be offered when a template is set.
        /// </summary>
        public bool CanCreateDefaultLocations => Template != null;

        private string _workingDocument = null;
        /// <summary>
        /// Local path of the file picked in BrowseLocalCentralFileCmdExecute. It is cleared when
        /// CreateEmptyProject is turned on.
        /// </summary>
        public string WorkingDocument
        {
            get { return _workingDocument; }
            set
            {
                if (_workingDocument != value)
                {
                    _workingDocument = value;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WorkingDocument));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanCreateProject));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
                }
            }
        }

        public RelayCommand BrowseTemplateProjectCmd { get; set; }
        public RelayCommand BrowsePwFolderCmd { get; set; }
        public RelayCommand BrowseConnectProjectCmd { get; set; }
        public RelayCommand BrowseLocalCentralFileCmd { get; set; }
        public RelayCommand BrowseProjectFolderCmd { get; set; }

        public RelayCommand BrowsePwConnectProjectCmd { get; set; }

        /// <summary>
        /// When Connect-hosted, the source is forced to SourceType.ProjectWise without asking.
        /// Otherwise the user chooses. A null source skips both branches, and so does a cancelled
        /// Connect pick; the follow-up block then still runs against any template chosen earlier.
        /// Cancelling the repository dialog returns at once.
        /// </summary>
        public void BrowseTemplateProjectCmdExecute(object parameter)
        {
            using (var logger = new ScopesLogger())
            {
                SourceType? source = SourceType.ProjectWise;
                
                if (!ConnectHosted)
                    source = SelectSource.SelectSourceDlg(_pbvm);

                if (source == SourceType.ProjectWise)
                {
                    // Single read-only pick of a .PwdiProj document from the repository, with
                    // switching between datasources allowed and local files excluded.
                    var sd = new SelectDocumentDialog(Dms.Provider)
                    {
                        MultipleSelection = false,
                        AllowLocal = false,
                        AllowDSSwitch = true,
                        Filter = string.Format("*{0} |*{0}||", ".PwdiProj"),
                        ReadOnly = true,
                        Title = LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Select_template_project
                    };
                    if (sd.ShowDialog() == DmsDialogResult.OK)
                    {
                        try
                        {
                            // Only the first selected ID is used. The local copy is refreshed
                            // before the project is parsed from it.
                            var tpl = DmsDocument.FromOdmaid(Dms.Provider, sd.SelectedOdmaids[0]);
                            tpl.UpdateLocalCopy(UpdateDocumentFlags.All);
                            var template = new ProjectDocument(new PwProjectDocument(tpl));
                            // An empty LoadedVersion means the document did not parse as a
                            // project, so Template keeps its previous value.
                            if (string.IsNullOrEmpty(template.Project.LoadedVersion))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.SelectedDocumentIsNotProject, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }
                            Template = template;
                        }
                        catch
                        {
                            // Any failure while fetching or parsing shows the same not-a-project
                            // message and leaves Template unchanged.
                            Ump.Provider.MsgBox(LocalizedStrings.SelectedDocumentIsNotProject, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    else
                    {
                        return;
                    }
                }
                else if (source == SourceType.Connect)
                {
                    string projectID = "";
                    string projectName = "";
                    // ChooseProject fills projectID and projectName through ref when it returns
                    // true.
                    if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Select_template_project,
                                                            ConnectClient.ConnectClient.SelectMode.All, ref projectID, ref projectName, WindowHnd))
                    {
                        try
                        {
                            ProjectShareDocument connDoc = new ProjectShareDocument(projectID, null);
                            
                            // A false result with status OK means the request succeeded but no
                            // project document exists. Any other status is shown through
                            // ToErrorDescription.
                            if (!connDoc.GetExist(out HttpStatusCode statusCode))
                            {
                                if (statusCode == HttpStatusCode.OK)
                                    Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_NotFound, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                                else
                                    Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" + statusCode.ToErrorDescription(LocalizedStrings.Project), LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }
                            // The local copy must download with status OK before the project is
                            // parsed, otherwise the method reports and returns.
                            HttpStatusCode stc = connDoc.UpdateLocalCopy();
                            if ( stc != HttpStatusCode.OK)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" + stc.ToErrorDescription(LocalizedStrings.Project), LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            var template = new ProjectDocument(connDoc);
                            if (string.IsNullOrEmpty(template.Project.LoadedVersion))
                            {
                                // Thrown so that the catch below reports the project as corrupted,
                                // like any other parse failure.
                                throw new NotSupportedException("Incorrect project format");
                            }
                            Template = template;
                        }
                        catch
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }

                // Runs after either source, and also when no new template was picked, as long as
                // some template is set.
                if (Template != null)
                {
                    try
                    {
                        // A template that brings its own standards folder replaces a separately
                        // included folder. PwFolder is cleared, and BrowsePwFolderCmd, refreshed
                        // below, then reports it cannot execute.
                        if (Template.Project.Folders.Any(f => f.FolderRole == FolderRole.StandardsFolder))
                        {
                            PwFolder = null;
                            BrowseProjectFolderCmd.RaiseCanExecuteChanged();
                        }

                        
                        if (!ConnectHosted)
                        {
                            // && binds tighter than ||. The template's ID is adopted either when
                            // none is set yet, or when the template's ID is non-empty, differs
                            // ignoring case, and the user answers Yes. Example: current "abc" and
                            // template "ABC" counts as equal, so no prompt appears. An empty
                            // current ID adopts the template's value even when that value is
                            // empty.
                            if (string.IsNullOrEmpty(ProjectWiseProjectID)
                                || !string.IsNullOrEmpty(Template.Project.ConnectProjectId) && !string.Equals(ProjectWiseProjectID, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase)
                                   && MessageBoxResult.Yes == Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_ProjectWise_project_of_Template_differs, LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header, MessageBoxButton.YesNo, MessageBoxImage.Question))
                            {
                                ProjectWiseProjectID = Template.Project.ConnectProjectId;
                                ProjectWiseProjectName = Template.Project.ConnectProjectName;

                                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
                                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));
                            }
                        } 
                        else
                        {
                            // When Connect-hosted, the associated ID is fixed by the chosen
                            // Connect project, so a mismatch is only reported.
                            if (!string.IsNullOrEmpty(Template.Project.ConnectProjectId) && !string.Equals(ProjectWiseProjectID, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_ProjectWise_project_of_Template_differs_info, LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header, MessageBoxButton.OK, MessageBoxImage.Information);
                            }
                        }

                        // ProjectWise folders
                        BrowsePwFolderCmd.RaiseCanExecuteChanged();
                    }
                    catch
                    {
                        // Any failure while reading the template's folders or project IDs ends
                        // here with one generic message.
                        Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Failed_to_retrieve_info, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
        }

        /// <summary>
        /// Disabled in empty-project mode, where Template is kept null.
        /// </summary>
        public bool BrowseTemplateProjectCmdCanExecute(object parameter)
        {
            return !CreateEmptyProject;
        }


        /// <summary>
        /// Leaves the associated project alone when Connect-hosted. Otherwise it looks up the
        /// connected project only when the folder is itself a project. Guid.Empty means none, and
        /// both ID and name are then set to empty strings.
        /// </summary>
        void SetConnectProjectByFolder(string folderOdmaid)
        {
            if (ConnectHosted)
                return;

            Guid connectProject = Guid.Empty;
           
            if (Dms.Provider.Folder.IsProject(folderOdmaid))
            {
                connectProject = Dms.Provider.Folder.GetConnectedProject(folderOdmaid);                
            }

            if (connectProject != Guid.Empty)
            {
                ProjectWiseProjectID = connectProject.ToString();
                // The name is fetched from the Connect client using the GUID's string form.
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
        /// The picker opens at the current included folder and returns the chosen ID through ref.
        /// After a pick, the associated project is re-derived from that folder, which overwrites
        /// any ID chosen earlier.
        /// </summary>
        public void BrowsePwFolderCmdExecute(object parameter)
        {
            string odmaid = PwFolder != null ? PwFolder.OdmaId : "";
            DmsDialogResult res = Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowsePwFolderCmdExecute_Include_folder_to_the_project, true, false, ref odmaid, true);
            if(res == DmsDialogResult.OK)
            {
                PwFolder = new Folder(odmaid, Dms.Provider);

                SetConnectProjectByFolder(PwFolder.OdmaId);
            }
        }

        /// <summary>
        /// Enabled only outside empty-project mode, and only when the template, if any, has no
        /// standards folder of its own.
        /// </summary>
        public bool BrowsePwFolderCmdCanExecute(object parameter)
        {
            if (!CreateEmptyProject)
            {
                // Allow picking standards folder in case of no template
                if(Template!=null)
                     return !Template.Project.Folders.Any(f => f.FolderRole==FolderRole.StandardsFolder);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Plain auto-properties. Every method that assigns them raises OnPropertyChanged for them
        /// by hand afterwards.
        /// </summary>
        public string ProjectWiseProjectName { get; set; } = null;
        public string ProjectWiseProjectID { get; set; } = null;

        /// <summary>
        /// If a template is set and the picked ID differs from the template's ConnectProjectId,
        /// ignoring case, the user must confirm. A No leaves ID and name unchanged. A template with
        /// no associated project also counts as differing from any non-empty pick.
        /// </summary>
        public void BrowsePwConnectProjectCmdExecute(object parameter)
        {
            string projectID = "";
            string projectName = "";
            if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project, 
                                    ConnectClient.ConnectClient.SelectMode.All, ref projectID, ref projectName, WindowHnd))
            {
                if (Template != null && !string.Equals(projectID, Template.Project.ConnectProjectId, StringComparison.OrdinalIgnoreCase))
                {
                    if (MessageBoxResult.No == Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Chosen_ProjectWise_project_differs_from_associated_of_Template, LocalizedStrings.CreateProjectVm_BrowseTemplateProjectCmdExecute_Associated_Template_differs_header, MessageBoxButton.YesNo, MessageBoxImage.Question))
                        return;
                }

                ProjectWiseProjectID = projectID;
                ProjectWiseProjectName = projectName;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));

            }
        }

        /// <summary>
        /// Disabled when Connect-hosted, because the association then comes from the Connect
        /// project itself.
        /// </summary>
        public bool BrowsePwConnectProjectCmdCanExecute(object parameter)
        {
            return !ConnectHosted;
        }


        /// <summary>
        /// Only the chosen path is stored; the file is not opened here.
        /// </summary>
        public void BrowseLocalCentralFileCmdExecute(object parameter)
        {
            var od = new OpenFileDialog
            {
                Multiselect = false,
                Title = LocalizedStrings.CreateProjectVm_BrowseLocalCentralFileCmdExecute_Select_central_model_document,
                Filter = LocalizedStrings.CreateProjectVm_BrowseLocalCentralFileCmdExecute_Revit_Projects + "|*.rvt",
            };
            if (od.ShowDialog() == true)
            {
                WorkingDocument = od.FileName;
            }
        }

        /// <summary>
        /// Disabled in empty-project mode, which also clears WorkingDocument.
        /// </summary>
        public bool BrowseLocalCentralFileCmdCanExecute(object parameter)
        {
            return !CreateEmptyProject;
        }


        /// <summary>
        /// Picks a Connect project as the location. If a project document already exists there, an
        /// error is shown and nothing changes. Otherwise the Connect setter clears any
        /// ProjectFolder, the project name becomes ProjectName (now read-only), and the same
        /// project becomes the associated ID and name.
        /// </summary>
        public void BrowseConnectProjectCmdExecute(object parameter)
        {
            string connProject = "";
            string projectName = "";
            if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_Select_Project,
                                        ConnectClient.ConnectClient.SelectMode.All, ref connProject, ref projectName, WindowHnd))
            {
                ProjectShareDocument connDoc = new ProjectShareDocument(connProject, projectName);
                if (connDoc.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CreateProjectVm_BrowseConnectProjectCmdExecute_The_project_is_already_created_here, LocalizedStrings.CreateProjectWindow_Ok_Click_Project_creation_error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                ConnectProjectDocument = connDoc;

                ProjectName = projectName;

                ProjectWiseProjectID = connProject;
                ProjectWiseProjectName = projectName;


                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectID));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectWiseProjectName));

            }
        }

        /// <summary>
        /// Always enabled, even after a folder location is chosen; a Connect pick simply replaces
        /// it.
        /// </summary>
        public bool BrowseConnectProjectCmdCanExecute(object parameter)
        {
            return true;
        }


        /// <summary>
        /// The picker starts at the current project folder. The folder's name fills ProjectName
        /// only when the name is null or empty, so a typed name is kept. The setter clears any
        /// Connect document.
        /// </summary>
        public void BrowseProjectFolderCmdExecute(object parameter)
        {
            string odmaid = ProjectFolder != null ? ProjectFolder.OdmaId : "";
            DmsDialogResult res = Dms.Provider.UI.SelectFolder(LocalizedStrings.CreateProjectVm_BrowseProjectFolderCmdExecute_Select_folder_for_the_project, true, false, ref odmaid, true);
            if (res == DmsDialogResult.OK)
            { 
                ProjectFolder = new Folder(odmaid, Dms.Provider);
                if(string.IsNullOrEmpty(ProjectName))
                    ProjectName = ProjectFolder.Name;
            }
        }

        /// <summary>
        /// Always enabled; a folder pick replaces any Connect location.
        /// </summary>
        public bool BrowseProjectFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// A name of only whitespace fails. Example: "  " trims to length 0, so the result is
        /// false. A location of either kind is also required.
        /// </summary>
        public bool CanCreateProject
        {
            get
            {
                if (ProjectName == null || ProjectName.Trim().Length == 0)
                    return false;

                return ProjectFolder != null || ConnectProjectDocument != null;
            }
        }

        /// <summary>
        /// Concatenates the localized messages whose conditions hold, in a fixed order.
        /// </summary>
        public string WarningText
        {
            get
            {
                string wt = "";
                if (string.IsNullOrEmpty(ProjectName))
                {
                    wt += LocalizedStrings.CreateProjectVm_WarningText_1;
                }
                if (ProjectFolder == null && ConnectProjectDocument == null)
                {
                    wt += LocalizedStrings.CreateProjectVm_WarningText_2;
                }
                // Warns when the included folder is the project folder itself and copying it is
                // requested.
                if (ProjectFolder != null && PwFolder != null && ProjectFolder.OdmaId == PwFolder.OdmaId && CreateCopyOfStandardsFolder)
                {
                    wt += LocalizedStrings.CreateProjectVm_WarningText_4;
                }
                // If the combined text ends with "\r\n", those two characters are removed once, so
                // the text has no trailing line break.
                if (wt.EndsWith("\r\n"))
                    wt = wt.Remove(wt.Length - 2);

                return wt;
            }
        }

        /// <summary>
        /// Recomputes WarningText on every read, so it is notified wherever WarningText is.
        /// </summary>
        public bool HaveWarning => !string.IsNullOrEmpty(WarningText);
    }
}
