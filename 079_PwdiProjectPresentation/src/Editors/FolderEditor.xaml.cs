/*
 * Backs a dialog that edits one project folder: its name, naming rule, role, attribute mapping and
 * the repository location it is bound to, which can be a ProjectWise folder, a Project Share
 * folder or a local or network path. The browse commands open a picker, replace
 * Folder.MappedRepositoryFolder with the choice, reset cached values and raise change
 * notifications for every derived property. ApplyChangesToObject then fills the folder with
 * content from the bound location. Folder must be assigned a non-null value before other members
 * are read, and Project must be set before members that read project data. Several values are
 * computed on first read and cached in fields, so they go stale unless those fields are reset.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using DmsApi;
using PwdiProject;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using DmsApi.Interfaces;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Parameters;
using SolriLia;

using MessageBox = System.Windows.MessageBox;
// ReSharper disable once RedundantUsingDirective

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Exposes a ProjectFolder and its owning Project to the editor view; most properties read or
    /// write straight through to Folder and raise notifications for the properties that depend on
    /// them.
    /// </summary>
    public class FolderEditorViewModel : PropertyObservable
    {
        /// <summary>
        /// Backing field for Folder; CanChangeLocalCacheFolder also reads it directly when it
        /// computes its cached answer.
        /// </summary>
        private ProjectFolder _folder;

        public ProjectFolder Folder
        {
            get => _folder;
            set
            {
                // The folder is stored first, so the environment lookup below can read it through
                // the Folder getter; no notification is raised for Folder itself.
                _folder = value;
                // explicit retrival of the environment   
                if (_folder.IsPwMapped)
                {
                    // The connection is found from the mapped repository id; this branch tests the
                    // folder's own IsPwMapped flag, not the view model's IsPWMapped.
                    var conn = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(Folder.MappedRepositoryFolder.RepositoryId);
                    if (conn != null)
                    {
                        // Login is tried once; if the connection is still not logged in,
                        // FolderEnvironment keeps its previous value.
                        if (!conn.IsLoggedIn)
                            conn.Login();
                        if (conn.IsLoggedIn)
                        {
                            var environment = PwdiProjectPresentationDms.Dms.Provider.Environment.GetFolderEnvironment(
                                Folder.MappedRepositoryFolder.RepositoryId, conn.Environments);

                            // When the folder has no environment, the localized "none" text is
                            // shown instead of a blank.
                            FolderEnvironment = environment != null
                                ? environment.Name
                                : LocalizedStrings.FolderEditorViewModel_Folder__none_;
                            
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FolderEnvironment));
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));
                        }
                    }
                }
            }
        }


        public Project Project { get; set; }

        public IParameterProvider ParameterProvider { get; set; }

        public ProjectDocument ProjectDocument { get; set; }

        /// <summary>
        /// Each command gets its can-execute and execute pair; BindCmd dispatches to one of the
        /// three browse commands based on the chosen location type.
        /// </summary>
        public FolderEditorViewModel()
        {
            BrowsePwCmd = new RelayCommand(BrowsePwCmdCanExecute, BrowsePwCmdExecute);
            BrowseLocalCmd = new RelayCommand(BrowseLocalCmdCanExecute, BrowseLocalCmdExecute);
            BrowseBindingCmd = new RelayCommand(BrowseBindingCmdCanExecute, BrowseBindingCmdExecute);
            BrowseConnectCmd = new RelayCommand(BrowseConnectCmdCanExecute, BrowseConnectCmdExecute);
            BindCmd = new RelayCommand(PushBindingCmdCanExecute, PushBindingCmdExecute);

        }

        public RelayCommand BindCmd { get; set; }
        public RelayCommand BrowsePwCmd { get; set; }
        public RelayCommand BrowseConnectCmd { get; set; }
        public RelayCommand BrowseLocalCmd { get; set; }
        public RelayCommand BrowseBindingCmd { get; set; }

        /// <summary>
        /// Wraps Folder.PopulateWithBoundContent; the browse commands set this to true after a
        /// successful selection.
        /// </summary>
        public bool BindFolderContent
        {
            get => Folder.PopulateWithBoundContent;
            set
            {
                // Returns early on an unchanged value, so the view is not notified for a no-op.
                if (Folder.PopulateWithBoundContent == value) return;
                Folder.PopulateWithBoundContent = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => BindFolderContent)));
            }
        }

        /// <summary>
        /// All five conditions must hold: the folder is not a working folder, its parent (if any)
        /// does not populate from bound content, CanChangeLocalCacheFolder is true, and the folder
        /// has no items and no subfolders. For example, one child item alone makes it false.
        /// </summary>
        public bool CanChangeBinding
        {
            get
            {
                return (Folder.FolderRole != FolderRole.WorkingFolder) && 
                    ((Folder.ParentFolder == null) || (! Folder.ParentFolder.PopulateWithBoundContent)) &&
                    (CanChangeLocalCacheFolder) &&
                    ( ! Folder.Items.Any()) &&
                    ( ! Folder.Folders.Any());
            }
        }

        /// <summary>
        /// The OK button stays disabled until the folder has a non-empty name.
        /// </summary>
        public bool OkEnabled => !String.IsNullOrEmpty(Name);

        public string Name
        {
            get => Folder.Name;
            // Equal values return early; OkEnabled is notified too because it depends on Name.
            set
            {
                if (Folder.Name == value) return;
                Folder.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => Name)));
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => OkEnabled)));
            }
        }

        public string NamingRule
        {
            get => Folder.NamingRule;
            // Changing the rule also refreshes IncorrectNamingFormat, which is computed from it.
            set
            {
                if (Folder.NamingRule == value) return;
                Folder.NamingRule = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => NamingRule)));
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => IncorrectNamingFormat)));
            }
        }

        /// <summary>
        /// A null rule counts as correctly formatted.
        /// </summary>
        public bool IncorrectNamingFormat
        {
            get
            {
                if (NamingRule == null) return false;
                // The rule is flagged when its '$' count is odd: "$a$" has 2, remainder 0, so the
                // format is accepted; "$a" has 1, remainder 1, so it is flagged.
                var rem = NamingRule.Count(c => c == '$') % 2;        
                return rem != 0;
            }
        }

        public bool PushBindingCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Reads the _location field directly, so it acts on the last value the Location getter or
        /// setter put there. A location type not listed in the switch does nothing, and each branch
        /// runs only when that command's can-execute check passes.
        /// </summary>
        public void PushBindingCmdExecute(object parameter)
        {
            switch (_location)
            {
                
                case RepositoryType.ProjectShare:
                    if (BrowseConnectCmdCanExecute(null))
                        BrowseConnectCmdExecute(null); 
                    break;
                case RepositoryType.PW:
                    if (BrowsePwCmdCanExecute(null))
                        BrowsePwCmdExecute(null);
                    break;
                case RepositoryType.Local:
                    if (BrowseLocalCmdCanExecute(null))
                        BrowseLocalCmdExecute(null);
                    break;
            }
        }

        /// <summary>
        /// Project Share binding additionally requires the project to have a ConnectProjectId.
        /// </summary>
        public bool CanChangeConnectBinding
        {
            get
            {
                return CanChangeBinding && !string.IsNullOrEmpty(Project.ConnectProjectId);
            }
        }

        /// <summary>
        /// Lets the user pick a ProjectWise folder, maps the folder to it, refreshes all
        /// mapping-related properties, reads the folder environment, and may auto-select a matching
        /// PW attribute mapping.
        /// </summary>
        public void BrowsePwCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {

                // select new one from ProjectWise
                var rootId = IsPWMapped
                    ? Folder.MappedRepositoryFolder.RepositoryId
                    : (ProjectDocument == null ? string.Empty : ProjectDocument.Document.FolderOdmaId);
                // rootId is passed by ref and read afterwards as the folder the user chose.
                if (PwdiProjectPresentationDms.Dms.Provider.UI.SelectFolder(LocalizedStrings.FolderEditorViewModel_BrowsePwCmdExecute_Select_folder_to_link, true, false, ref rootId) == DmsDialogResult.OK)
                {
                    try
                    {
                        // The repository folder's name is taken only when the user has not typed
                        // one, so a name already entered is kept.
                        if (string.IsNullOrEmpty(Folder.Name))
                        {
                            Name = PwdiProjectPresentationDms.Dms.Provider.Folder.GetName(rootId);
                        }

                        // The whole mapping reference is replaced; OriginalName takes Name after
                        // any autofill above.
                        Folder.MappedRepositoryFolder = new RepositoryObjectRef
                        {
                            Repository = new Repository { RepositoryType = RepositoryType.PW },
                            RepositoryId = rootId,
                            RepositoryPath =
                                PwdiProjectPresentationDms.Dms.Provider.Folder.GetMoniker(rootId),
                            OriginalName = Name
                        };

                    }
                    catch
                    {
                        // Any failure while reading the chosen folder clears the mapping, shows an
                        // error and returns before the binding flag or notifications change.
                        Folder.MappedRepositoryFolder = null;
                        Ump.Provider.MsgBox(LocalizedStrings.CannotCreateLocationSelected, LocalizedStrings.UpdateProjectItem, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    BindFolderContent = true;
                    // Clearing the cache makes RequiredMappingEnvironment recompute for the new
                    // mapping on its next read.
                    _requiredMappingEnv = null;
                    // Every property derived from the mapping or role is re-raised so bindings
                    // reread them.
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RequiredMappingEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWPublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingTooltip));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrSharePublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveNameTemplate));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));



                    // The environment is resolved against the active connection's environments,
                    // not the connection found for the folder in the Folder setter.
                    var environment = PwdiProjectPresentationDms.Dms.Provider.Environment.GetFolderEnvironment(
                        rootId, PwdiProjectPresentationDms.Dms.Provider.ActiveConnection.Environments);

                    FolderEnvironment = environment != null
                        ? environment.Name
                        : LocalizedStrings.FolderEditorViewModel_Folder__none_;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FolderEnvironment));

                    // Auto-selection only applies for roles where a mapping can be specified.
                    if (CanSpecifyMapping)
                    {
                        // check mapping rules
                        string requiredEnvironmet = RequiredMappingEnvironment;
                        // Only runs when no mapping is chosen yet, so an existing user choice is
                        // never replaced.
                        if (Mapping == _noMappingSelected)
                        {
                            // RequiredMappingEnvironment returns the localized "none" text when no
                            // environment is found. That text is non-empty, so the lookup still
                            // runs, and picks a PW mapping only if one has that exact Target.
                            if (!string.IsNullOrEmpty(requiredEnvironmet) || Mapping.Target != requiredEnvironmet)
                            {
                                //Autoselect before user can change 
                                var mapping = Project.Mappings.FirstOrDefault(m => m.Type == MappingType.PW &&
                                                                                   m.Target == requiredEnvironmet);
                                if (mapping != null)
                                {
                                    // Assigning through the Mapping property writes
                                    // Folder.AttributeMapping and notifies the view.
                                    Mapping = mapping;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// All three browse commands share CanRemap as their enable rule.
        /// </summary>
        public bool BrowsePwCmdCanExecute(object parameter)
        {
            return CanRemap;
        }

        /// <summary>
        /// Lets the user pick a Project Share folder in a browser window and maps the folder to it.
        /// </summary>
        public void BrowseConnectCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // validate user is logged in 
                if (string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_You_are_not_logged_in_to_CONNECTION_Client_, LocalizedStrings.Error, MessageBoxButton.OK,
                                        MessageBoxImage.Error);
                    return;
                }

                // show a window with Project Share structure and validation 
                var window = new ProjectShareBrowser
                {
                    ProjectShareVM = new ProjectShareVM(Project)
                    {
                        Title = LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_Select_Project_Share_Folder
                    }
                };
                
                var result = window.ShowDialog();
                // ShowDialog returns a nullable bool; only an explicit true continues, so closing
                // or cancelling leaves the mapping unchanged.
                if (result.HasValue && result.Value)
                {
                    var selectedNode = window.SelectedItem as ProjectShare.Folder;
                    // Unlike the PW and local commands, the folder's name is always overwritten
                    // with the selected node's name.
                    Name = selectedNode.Name;
                    Folder.MappedRepositoryFolder = new RepositoryObjectRef
                    {
                        Repository = new Repository() { RepositoryType = RepositoryType.ProjectShare },
                        RepositoryId = selectedNode.Id.ToString(),
                        RepositoryPath = selectedNode.Path, OriginalName = selectedNode.Name
                    };
                    // A top-level node has no parent, so ParentRepositoryId is left unset in that
                    // case.
                    if (selectedNode.Parent != null)
                    {
                        Folder.MappedRepositoryFolder.ParentRepositoryId = selectedNode.Parent.IdString;
                    }


                    BindFolderContent = true;
                    // Project Share locations have no environment, so the displayed environment is
                    // cleared.
                    FolderEnvironment = "";
                    _requiredMappingEnv = null;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RequiredMappingEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWPublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingTooltip));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveNameTemplate));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrSharePublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                }
            }
        }

        public bool BrowseConnectCmdCanExecute(object parameter)
        {
            return CanRemap;
        }

        /// <summary>
        /// Lets the user pick a local or network directory and maps the folder to it.
        /// </summary>
        public void BrowseLocalCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                var dialog = new FolderBrowserDialog
                {
                    SelectedPath = IsMapped && !IsPWMapped ? Folder.MappedRepositoryFolder.RepositoryId : "",
                };
                var result = dialog.ShowDialog();
                if (result == DialogResult.OK)
                {
                    if (String.IsNullOrEmpty(Folder.Name))
                    {
                        // Uses the last path segment as the name: "C:\Projects\Alpha" gives
                        // "Alpha", while a drive root such as "C:\" gives an empty name.
                        Name = Path.GetFileName(dialog.SelectedPath);
                    }

                    // A mapped drive path is converted to its network form, which is stored as
                    // both the id and the path.
                    string path = DmsExtenstions.GetNetworkPathFromMappedDrivePath(dialog.SelectedPath);
                    Folder.MappedRepositoryFolder = new RepositoryObjectRef { 
                        Repository = new Repository {RepositoryType = RepositoryType.Local}, 
                        RepositoryId = path, 
                        RepositoryPath = path, 
                        OriginalName = Name
                    };

                    BindFolderContent = true;
                    _requiredMappingEnv = null;


                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RequiredMappingEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWPublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingTooltip));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));

                    // Local folders have no environment, so the displayed value is cleared and
                    // notified.
                    FolderEnvironment = "";
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FolderEnvironment));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveNameTemplate));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrSharePublishFolder));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                }
            }
        }

        public bool BrowseLocalCmdCanExecute(object parameter)
        {
            return CanRemap;
        }

        /// <summary>
        /// Remapping is allowed only for an empty folder whose parent does not populate its content
        /// from a binding.
        /// </summary>
        public bool CanRemap
        {
            get
            {
                return
                    ( ! Folder.Items.Any())
                    && (!Folder.Folders.Any())
                    && (Folder.ParentFolder == null || !Folder.ParentFolder.PopulateWithBoundContent);
            }
        }

        /// <summary>
        /// Sentinel for "no mapping" shown at the top of Mappings; the Mapping setter converts it
        /// to null on the folder, and the getter converts null back to it.
        /// </summary>
        private readonly Mapping _noMappingSelected = new Mapping { Name = null };

        /// <summary>
        /// Roles for which a PW-mapped folder may carry an attribute mapping.
        /// </summary>
        private bool CanHaveMappingByRole
        {
            get
            {
                return Role == FolderRole.BIM360_Publish ||
                       Role == FolderRole.BIM360_Sheets ||
                       Role == FolderRole.PublishFolder ||
                       Role == FolderRole.WorkingFolder;
            }
        }   
              
        /// <summary>
        /// A working folder can always specify a mapping; the other listed roles can only when
        /// mapped to ProjectWise.
        /// </summary>
        public bool CanSpecifyMapping
        {
            get
            {
                return (IsPWMapped && CanHaveMappingByRole) || Role == FolderRole.WorkingFolder;
            }
        }

        public bool IsMapped => Folder.MappedRepositoryFolder != null;

        /// <summary>
        /// False whenever there is no mapping, so the repository type is only read from an existing
        /// reference.
        /// </summary>
        public bool IsPWMapped => 
            (!IsMapped) ? false : 
            (Folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW);

        public bool IsProjectShareMapped =>
            (!IsMapped) ? false :
            (Folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare);

        public bool IsPwOrShareMapped => IsPWMapped || IsProjectShareMapped;

        /// <summary>
        /// Only LocalCache folders offer a local folder binding.
        /// </summary>
        public bool CanHaveLocalBinding => Folder.FolderRole == FolderRole.LocalCache;

        public bool CanHaveBinding => Folder.FolderRole != FolderRole.WorkingFolder && Folder.FolderRole != FolderRole.Undefined;

        /// <summary>
        /// Project Share paths are converted for display; every other mapping shows
        /// Folder.LinkedPath as stored.
        /// </summary>
        public string MappedLocation
        {
            get
            {
                if (IsProjectShareMapped)
                {
                    return DmsExtenstions.GetProjectSharePath(Folder.LinkedPath);
                }
                else
                {
                    return Folder.LinkedPath;
                }
            }
        }

        /// <summary>
        /// With no location this shows the path label followed by the "none" text; otherwise it
        /// shows the label followed by the location.
        /// </summary>
        public string MappedLocationUI => 
            string.IsNullOrEmpty(MappedLocation) ? LocalizedStrings.Path_ + " " + LocalizedStrings.FolderEditorViewModel_Folder__none_ : 
                                 LocalizedStrings.Path_ + " " + MappedLocation;

        /// <summary>
        /// Cached result of RequiredMappingEnvironment; null means not yet computed, and the browse
        /// commands reset it to null.
        /// </summary>
        private string _requiredMappingEnv;

        public string RequiredMappingEnvironment
        {
            get
            {
                // Once computed, the value is returned without contacting the repository again,
                // including a cached "none".
                if (_requiredMappingEnv != null) // cached result 
                    return _requiredMappingEnv;

                // The cache is set to "none" before the checks, so each early return below leaves
                // "none" cached.
                _requiredMappingEnv = LocalizedStrings.FolderEditorViewModel_Folder__none_;
                if (!IsMapped) return _requiredMappingEnv;
                if (Folder.FolderRole == FolderRole.WorkingFolder) return _requiredMappingEnv;
                if (Folder.MappedRepositoryFolder != null && Folder.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW) return _requiredMappingEnv;

                // Unlike the Folder setter, the lookup here uses Folder.GetFolder().OdmaId rather
                // than the mapped repository id.
                var conn = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(Folder.GetFolder().OdmaId);
                if (conn == null) return _requiredMappingEnv;
                // Login is tried once; a connection still logged out yields "none".
                if (!conn.IsLoggedIn)
                    conn.Login();
                if (!conn.IsLoggedIn) return _requiredMappingEnv;

                var environment = PwdiProjectPresentationDms.Dms.Provider.Environment.GetFolderEnvironment(
                    Folder.GetFolder().OdmaId, conn.Environments);

                if (environment != null)
                    _requiredMappingEnv = environment.Name;

                return _requiredMappingEnv;
            }
            // Setting the value also raises its change notification.
            private set
            {
                _requiredMappingEnv = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RequiredMappingEnvironment));
            }
        }

        /// <summary>
        /// True only for a ProjectWise-mapped publish or sheets folder.
        /// </summary>
        public bool NeedsMappingWithEnvironment => IsPWMapped && IsPWPublishFolder;

        /// <summary>
        /// Builds a new list on every read: the sentinel first, then RevitFile mappings for a
        /// working folder or PW mappings for any other role.
        /// </summary>
        public List<Mapping> Mappings
        {
            get
            {
                var mappings = new List<Mapping>();
                mappings.Add(_noMappingSelected);
                if (Folder.FolderRole == FolderRole.WorkingFolder)
                    mappings.AddRange(Project.Mappings.Where(m => m.Type == MappingType.RevitFile));
                else
                    mappings.AddRange(Project.Mappings.Where(m => m.Type == MappingType.PW));
                return mappings;
            }
        }

        /// <summary>
        /// True when the folder is mapped to ProjectWise and its role is one of the three
        /// publish-type roles.
        /// </summary>
        public bool IsPWPublishFolder =>
            (IsPWMapped) &&
            (Role == FolderRole.BIM360_Publish ||
               Role == FolderRole.PublishFolder ||
               Role == FolderRole.BIM360_Sheets);

        /// <summary>
        /// Same role test as IsPWPublishFolder but also accepts Project Share mappings.
        /// </summary>
        public bool IsPwOrSharePublishFolder =>
            (IsPwOrShareMapped) &&
            (Role == FolderRole.BIM360_Publish ||
               Role == FolderRole.PublishFolder ||
               Role == FolderRole.BIM360_Sheets);

        public bool CanHaveNameTemplate => Role == FolderRole.BIM360_Publish ||
               Role == FolderRole.PublishFolder ||
               Role == FolderRole.BIM360_Sheets;

        /// <summary>
        /// PW publish folders get the metadata tooltip; any other folder gets the working folder or
        /// location tooltip by role.
        /// </summary>
        public string MappingTooltip
        {
            get
            {
                if (IsPWPublishFolder)
                    return LocalizedStrings.Mapping_to_be_used_for_mata_data_initialisation_in_documents_published_to_this_folder;

                return Role == FolderRole.WorkingFolder ? LocalizedStrings.WorkingFolderMappingTooltip : LocalizedStrings.LocationMappingTooltip;
            }
        }

        /// <summary>
        /// Null means not yet computed; the answer is computed once and kept for the life of the
        /// view model.
        /// </summary>
        bool? _canChangeLocalCacheFolder = null;
        public bool CanChangeLocalCacheFolder
        {
            get
            {
                if (_canChangeLocalCacheFolder == null)
                {
                    // Scans every project item's attachments; if any attachment points to an item
                    // whose parent folder has this folder's Id, the local cache folder cannot be
                    // changed.
                    _canChangeLocalCacheFolder = ! Project.ItemsFlat.Any(c =>
                                              c.Attachments != null &&
                                              c.Attachments.Any(e =>
                                                                e.ProjectItem != null &&
                                                                e.ProjectItem.ParentFolder.Id == _folder.Id));
                }
                return (bool) _canChangeLocalCacheFolder;
            }
        }

        /// <summary>
        /// Changing the role can invalidate the current mapping and alters almost every derived
        /// flag, so the setter notifies them all; it has no equality check.
        /// </summary>
        public FolderRole Role
        {
            get => Folder.FolderRole;
            set
            {
                Folder.FolderRole = value;

                //Reset mappings 
                if (_noMappingSelected != Mapping)
                {
                    // Mappings is rebuilt for the new role, so a mapping of the wrong type for
                    // that role is reset to the sentinel.
                    if (! Mappings.Contains(Folder.AttributeMapping))
                        Mapping = _noMappingSelected;
                }

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
                OnPropertyChanged(PropertySupport.ExtractPropertyName((() => RequiredMappingEnvironment)));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWPublishFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveLocalBinding));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveBinding));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsBindingSpecified));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanChangeRole));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingTooltip));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveNameTemplate));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrSharePublishFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanChangeBinding));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanChangeConnectBinding));

            }
        }

        /// <summary>
        /// The folder stores null for "no mapping"; the view always sees the sentinel instead of
        /// null.
        /// </summary>
        public Mapping Mapping
        {
            get => Folder.AttributeMapping ?? _noMappingSelected;
            set
            {
                Folder.AttributeMapping = value == _noMappingSelected ? null : value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mapping));
            }
        }

        private List<RepositoryType> _locations;
        /// <summary>
        /// Built once on first read; ProjectShare is offered first and only when the project has a
        /// ConnectProjectId, followed by PW and Local.
        /// </summary>
        public List<RepositoryType> Locations
        {
            get
            {
                if (_locations == null)
                {
                    _locations = new List<RepositoryType>();
                    if (!string.IsNullOrEmpty(Project.ConnectProjectId))
                    {
                        _locations.Add(RepositoryType.ProjectShare);
                    }

                    _locations.Add(RepositoryType.PW);
                    _locations.Add(RepositoryType.Local);
                }
                return _locations;
            }
        }

        private RepositoryType _location;
        /// <summary>
        /// Guards the one-time derivation of _location from the current mapping.
        /// </summary>
        private bool _locationInitialized;

        public RepositoryType Location
        {
            get
            {
                // On first read the location comes from the mapping: any mapping starts as Local,
                // then Project Share or PW overrides it; an unmapped folder keeps
                // default(RepositoryType).
                if (!_locationInitialized)
                {
                    _locationInitialized = true;
                    // are there any locations
                    if (IsMapped)
                    {
                        _location = RepositoryType.Local;
                    }
                    if (IsProjectShareMapped)
                    {
                        _location = RepositoryType.ProjectShare;
                    }
                    if (IsPWMapped)
                    {
                        _location = RepositoryType.PW;
                    }
                }
                return _location;
            }
            // Does not mark the value initialised, so a value set before the first read of a
            // mapped folder is replaced by the derived one.
            set { _location = value; }
        }


        /// <summary>
        /// Lists every FolderRole value; Distinct drops repeats that appear when enum members share
        /// a value.
        /// </summary>
        public List<FolderRole> Roles => Enum.GetValues(typeof(FolderRole)).Cast<FolderRole>().Distinct().ToList();

        /// <summary>
        /// Fills the folder from its bound location; does nothing unless content binding is on, the
        /// folder is mapped and a project document is set.
        /// </summary>
        public void ApplyChangesToObject()
        {
            if (!BindFolderContent) return;
            if (!IsMapped) return;

            if (ProjectDocument == null) return;

            if (IsPWMapped)
            {
                // PW content is loaded only when a connection exists and is logged in, possibly
                // after one login attempt; otherwise the folder is left unpopulated.
                var conn =
                    PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(Folder.MappedRepositoryFolder.RepositoryId);
                if (conn != null)
                {
                    if (!conn.IsLoggedIn)
                        conn.Login();
                    if (conn.IsLoggedIn)
                    {
                        Project.PopulateDmsItems(Folder);
                        // Records whether the mapped PW folder is a project as the mapping's
                        // metadata source flag.
                        Folder.MappedRepositoryFolder.MetaDataSource = PwdiProjectPresentationDms.Dms.Provider.Folder.IsProject(Folder.MappedRepositoryFolder.RepositoryId);
                    }
                }
               
            }
            else if (IsProjectShareMapped)
            {
                Project.PopulateProjectShareItems(Folder);
            }
            else
            {
                Project.PopulateLocalItems(Folder);
            }

            //Check if need to reinit mappings 
            if (Folder.FolderRole == FolderRole.LocalCache && MappedLocalFolderChanged)
                ProjectDocument.ReinitialiseDocumentMapping(true);




        }

        /// <summary>
        /// Set to true by the MappedLocalFolder setter and not reset by this class.
        /// </summary>
        public bool MappedLocalFolderChanged { get; set; }

        public string MappedLocalFolder
        {
            get => Folder.MappedLocalFolder;
            // Any assignment, even of the same path, flags the local folder as changed for
            // ApplyChangesToObject.
            set
            {
                Folder.MappedLocalFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocalFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsBindingSpecified));
                MappedLocalFolderChanged = true;
            }
        }

        public bool UsesMappedLocalFolder
        {
            get => Folder.UsesMappedLocalFolder;
            set
            {
                Folder.UsesMappedLocalFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => UsesMappedLocalFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsBindingSpecified));
            }
        }

        /// <summary>
        /// True when the folder reports its bound location as not available.
        /// </summary>
        public bool CannotResolveLocation => Folder.GetBoundLocationState() == BoundLocationState.NotAvailable;

        /// <summary>
        /// Picking a directory both stores it and turns on use of the mapped local folder;
        /// cancelling changes nothing.
        /// </summary>
        public void BrowseBindingCmdExecute(object parameter)
        {
            var dialog = new FolderBrowserDialog { SelectedPath = MappedLocalFolder };
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                MappedLocalFolder = dialog.SelectedPath;
                UsesMappedLocalFolder = true;
            }
        }
        public bool BrowseBindingCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Plain auto-property; callers that change it raise its notification themselves.
        /// </summary>
        public string FolderEnvironment { get; set; }

        /// <summary>
        /// A design subfolder inside a design subfolder may always change role; any other folder
        /// only when it has no subfolders and no items.
        /// </summary>
        public bool CanChangeRole
        {
            get
            {
                // we should allow changing a role from folder somewhere withing design to another design folder 
                if (Folder.ParentFolder != null &&
                    (Folder.ParentFolder.FolderRole == FolderRole.DesignSubfolder && Folder.FolderRole == FolderRole.DesignSubfolder))
                {
                    return true;
                }
                return !Folder.Folders.Any() && !Folder.Items.Any();
            }
        }

        /// <summary>
        /// For a LocalCache folder a binding is still needed until the mapped folder is in use and
        /// has a path; for example, a set path with UsesMappedLocalFolder false still needs one.
        /// </summary>
        public bool NeedsBindingSpecified => 
            Role == FolderRole.LocalCache && (!UsesMappedLocalFolder || String.IsNullOrEmpty(MappedLocalFolder));

        private bool _isPopupOpened;

        public bool IsPopupOpened
        {
            get => _isPopupOpened;
            set
            {
                if (_isPopupOpened == value) return;
                _isPopupOpened = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPopupOpened));
            }
        }

        private bool _noParametersSource;

        public bool NoParametersSource
        {
            get => _noParametersSource;
            set
            {
                if (_noParametersSource == value) return;
                _noParametersSource = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NoParametersSource));
            }
        }
        
        private IEnumerable<CategoryNodeVm> _paramRoot;

        /// <summary>
        /// Without a provider this flags NoParametersSource and returns null, without caching.
        /// Otherwise the category nodes are built once and cached, and an empty category list also
        /// sets NoParametersSource.
        /// </summary>
        public IEnumerable<CategoryNodeVm> Parameters
        {
            get
            {
                if (ParameterProvider == null)
                {
                    NoParametersSource = true;
                    return null;
                }
                if (_paramRoot != null) return _paramRoot;
                _paramRoot = ParameterProvider.Categories.Select(c => new CategoryNodeVm(null, c)).ToList();
                NoParametersSource = !_paramRoot.Any();
                return _paramRoot;
            }
        }
    }


}
