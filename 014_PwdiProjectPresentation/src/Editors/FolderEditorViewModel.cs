/*
 * Edits one ProjectFolder for a binding dialog: its name, naming rule, role, attribute mapping and
 * the repository location its content is bound to (a PW folder, a Project Share folder or a local
 * or network drive folder). The three browse commands each open a picker, replace
 * Folder.MappedRepositoryFolder and then raise change notifications for the many derived
 * properties, which are recomputed from Folder on every read. Folder and Project must be set
 * before any property is read. RequiredMappingEnvironment, CanChangeLocalCacheFolder, Locations,
 * Location and Parameters cache their first result in fields. ApplyChangesToObject fills the
 * folder's items from the bound source through Project's populate methods.
 */
using DmsApi;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using SolriLia;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;

namespace PwdiProjectPresentation.Editors
{
	public class FolderEditorViewModel : PropertyObservable
	{
        /// <summary>
        /// Backing field read directly by CanChangeLocalCacheFolder; every other member goes
        /// through Folder.
        /// </summary>
        private ProjectFolder _folder;
        public ProjectFolder Folder
        {
            get
            {
                return _folder;
            }
            set
            {
                // The value must not be null, because IsPwMapped is read straight after it is
                // stored.
                _folder = value;

                if (_folder.IsPwMapped)
                {
                    // For a PW-mapped folder, the connection that owns the repository id is found
                    // and logged in so the folder's environment name can be shown in
                    // FolderEnvironment.
                    var conn = Dms.Provider.GetConnectionByFolder(Folder.MappedRepositoryFolder.RepositoryId);
                    if (conn != null)
                    {
                        if (!conn.IsLoggedIn)
                            conn.Login();

                        // Rechecked after Login because the login may not succeed; in that case
                        // FolderEnvironment keeps its previous value and no notification is
                        // raised.
                        if (conn.IsLoggedIn)
                        {
                            var env = Dms.Provider.Environment.GetFolderEnvironment(Folder.MappedRepositoryFolder.RepositoryId, conn.Environments);
                            // When the folder has no environment, the localized "none" text is
                            // shown instead of an empty string.
                            FolderEnvironment = env != null ? env.Name : LocalizedStrings.FolderEditorViewModel_Folder__none_;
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
        /// Sentinel entry that stands for "no mapping" in the Mappings list. It is compared by
        /// reference: the Mapping getter returns it when Folder.AttributeMapping is null, and the
        /// setter turns it back into null.
        /// </summary>
        readonly Mapping _noMappingSelected = new Mapping
        {
            Name = null
        };
		public FolderEditorViewModel()
		{
			// Each command pairs a can-execute check with its action; BindCmd dispatches to one of
			// the three location browse commands.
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

		public bool BindFolderContent
		{
			get => Folder.PopulateWithBoundContent;
			set
			{
				// The equality guard stops a notification from being raised when nothing changed.
				if (Folder.PopulateWithBoundContent == value)
					return;
				Folder.PopulateWithBoundContent = value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => BindFolderContent));
			}
		}
		/// <summary>
		/// Binding is locked for SPACE folders, for children of a folder that populates with bound
		/// content, when attachments refer to items in this folder, and when the folder already
		/// holds items or subfolders. For example, a PUBLISH folder that holds one document returns
		/// false.
		/// </summary>
		public bool CanChangeBinding
		{
			get
			{
				if (Folder.FolderRole == FolderRole.SPACE)
					return false;
				if (Folder.ParentFolder != null && Folder.ParentFolder.PopulateWithBoundContent) 
					return false;
				if (!CanChangeLocalCacheFolder)
					return false;
				if (Folder.Items.Any() || Folder.Folders.Any()) 
					return false;
				return true;
			}
		}
		public bool OkEnabled
		{
			// Name feeds this property, so the Name setter raises change notifications for both.
			get { return !string.IsNullOrEmpty(Name); }
		}
		public string Name
		{
			get { return Folder.Name;}
			set
			{
				if (Folder.Name == value)
					return;
				Folder.Name = value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
			}
		}
		public string NamingRule
		{
			get { return Folder.NamingRule; }
			set
			{
				if (Folder.NamingRule == value)
					return;
				Folder.NamingRule = value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NamingRule));
				// The naming-rule check depends on the text, so it is re-evaluated on every
				// change.
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IncorrectNamingFormat));
			}
		}
		/// <summary>
		/// True when the rule holds an odd number of '$' characters. Integer division drops the
		/// remainder: for "$a$b$" the count is 3, 3/2*2 is 2, which differs from 3, so the format
		/// is reported wrong; "$a$" gives 2, which matches, so it is accepted. A null rule counts
		/// as correct, and so does an empty rule, whose count is 0.
		/// </summary>
		public bool IncorrectNamingFormat
		{
			get
			{
				if (NamingRule == null)
					return false;
				var dc = NamingRule.Count(c => c == '$');
				return !(dc/2*2 == dc);
			}
		}

        public bool PushBindingCmdCanExecute(object parameter)
        {
			return true;
        }

        public void PushBindingCmdExecute(object parameter)
        {
	        // Switches on the _location field and not on the Location getter, so the value derived
	        // from the current mapping is used only if Location was read earlier. Location values
	        // outside these three cases do nothing.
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
				case RepositoryType.MappedDrive:
					if (BrowseLocalCmdCanExecute(null))
						BrowseLocalCmdExecute(null);
					break;
			}
        }

	    /// <summary>
	    /// Project Share binding also needs the project to carry a connect project id.
	    /// </summary>
	    public bool CanChangeConnectBinding => CanChangeBinding && !string.IsNullOrEmpty(Project.ConnectProjectId);

        public void BrowsePwCmdExecute(object parameter)
        {
	        using (new ScopesLogger())
	        {
		        // The picker starts from the current PW folder when there is one, otherwise from
		        // the document's folder, otherwise from an empty id; SelectFolder writes the
		        // user's choice back into id through ref.
		        var id = IsPWMapped ? Folder.MappedRepositoryFolder.RepositoryId :
			        ProjectDocument == null ? String.Empty : ProjectDocument.Document.FolderOdmaId;
		        if (Dms.Provider.UI.SelectFolder(LocalizedStrings.FolderEditorViewModel_BrowsePwCmdExecute_Select_folder_to_link, true, false, ref id, true) == DmsDialogResult.OK)
		        {
			        try
			        {
				        // A name the user already typed is kept; only an empty name is filled from
				        // the chosen folder.
				        if (string.IsNullOrEmpty(Folder.Name))
					        Name = Dms.Provider.Folder.GetName(id);

				        Folder.MappedRepositoryFolder = new RepositoryObjectRef
				        {
					        Repository = new Repository { RepositoryType = RepositoryType.PW },
					        RepositoryId = id,
					        RepositoryPath = Dms.Provider.Folder.GetMoniker(id),
					        OriginalName = Name
				        };
			        }
			        catch
			        {
				        // Any failure while reading the chosen folder leaves the folder unbound,
				        // shows a message and returns before any notification is raised.
				        Folder.MappedRepositoryFolder = null;
				        Ump.Provider.MsgBox(LocalizedStrings.CannotCreateLocationSelected, LocalizedStrings.UpdateProjectItem, MessageBoxButton.OK, MessageBoxImage.Hand);
				        return;
			        }


			        BindFolderContent = true;
			        // Clearing the cache makes RequiredMappingEnvironment recompute on its next
			        // read, which the notifications below trigger.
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
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwOrSharePublishFolder));
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsMappingWithEnvironment));
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanHaveNameTemplate));
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
			        // Here the environment is looked up through the active connection, not through
			        // the connection found by folder id as in the Folder setter.
			        var env = Dms.Provider.Environment.GetFolderEnvironment(id,
				        Dms.Provider.ActiveConnection.Environments);
			        FolderEnvironment = env != null ? env.Name : LocalizedStrings.FolderEditorViewModel_Folder__none_;
			        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FolderEnvironment));

			        // When no mapping is chosen yet, the first folder-attribute mapping whose
			        // Target equals the required environment name is picked automatically; if none
			        // matches, the selection stays empty.
			        if (CanSpecifyMapping)
			        {
				        string requiredEnvironmet = RequiredMappingEnvironment;
				        if (Mapping == _noMappingSelected &&
				            (!string.IsNullOrEmpty(requiredEnvironmet) || Mapping.Target != requiredEnvironmet))
				        {
					        Mapping found = Project.Mappings.FirstOrDefault(m =>
						        m.Type == MappingType.FolderAttribute && m.Target == requiredEnvironmet);
					        if (found != null)
						        Mapping = found;
				        }
			        }
		        }
	        }
        }

        /// <summary>
        /// All three browse commands share CanRemap, so they are enabled or disabled together.
        /// </summary>
        public bool BrowsePwCmdCanExecute(object parameter)
        {
            return CanRemap;
        }

        public void BrowseConnectCmdExecute(object parameter)
        {
			using (new ScopesLogger())
			{
				// An empty current user name on the connect client is treated as not logged in,
				// and the browser is not opened.
				if (string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
				{
					Ump.Provider.MsgBox(LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_You_are_not_logged_in_to_CONNECTION_Client_, LocalizedStrings.Error, MessageBoxButton.OK,
						MessageBoxImage.Hand);
					return;
				}

				ProjectShareBrowser psFolder = new ProjectShareBrowser
				{
					ProjectShareVM = new ProjectShareVM(Project)
					{
						Title = LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_Select_Project_Share_Folder
					}
				};
				// ShowDialog returns a nullable bool, and null counts as cancelled.
				if (psFolder.ShowDialog() ?? false)
				{
					var psf = psFolder.SelectedItem as Folder;
					// Unlike the PW and local browsers, this one always overwrites Name with the
					// chosen folder's name.
					Name = psf.Name;

					Folder.MappedRepositoryFolder = new RepositoryObjectRef
					{
						Repository = new Repository {RepositoryType = RepositoryType.ProjectShare},
						RepositoryId = psf.Id.ToString(),
						RepositoryPath = psf.Path,
						OriginalName = psf.Name
					};
					// The parent id is recorded only when the chosen folder has a parent.
					if (psf.Parent != null)
						Folder.MappedRepositoryFolder.ParentRepositoryId = psf.Parent.IdString;

					BindFolderContent = true;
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

        public void BrowseLocalCmdExecute(object parameter)
        {
			using (new ScopesLogger())
			{
				var fldd = new System.Windows.Forms.FolderBrowserDialog();
				// The picker opens at the current bound path only when the folder is mapped to a
				// non-PW location; otherwise it opens with an empty path.
				fldd.SelectedPath = IsMapped && !IsPWMapped ? Folder.MappedRepositoryFolder.RepositoryId : "";
				if (fldd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					if (string.IsNullOrEmpty(Name))
						Name = System.IO.Path.GetFileName(fldd.SelectedPath);
					// A mapped-drive path is turned into its network form, and that form is stored
					// as both the id and the path. BindFolderContent is left as it was.
					var networkFolder = fldd.SelectedPath.GetNetworkPathFromMappedDrivePath();
					Folder.MappedRepositoryFolder = new RepositoryObjectRef
					{
						Repository = new Repository { RepositoryType = RepositoryType.MappedDrive },
						RepositoryId = networkFolder,
						RepositoryPath = networkFolder,
						OriginalName = Name
					};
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

        public bool CanRemap
        {
            get
            {
                // Remapping is allowed only while the folder is empty and its parent does not
                // populate with bound content. Unlike CanChangeBinding, role and attachments are
                // not checked.
                return !Folder.Items.Any() && !Folder.Folders.Any() && (Folder.ParentFolder == null || !Folder.ParentFolder.PopulateWithBoundContent);
            }
        }

		private bool CanHaveMappingByRole => Role == FolderRole.PDFFIN || Role == FolderRole.PDFOUT || Role == FolderRole.PUBLISH || Role == FolderRole.SPACE;
		/// <summary>
		/// SPACE folders can always choose a mapping; other roles need a PW binding and a
		/// publish-type role (PDFFIN, PDFOUT or PUBLISH).
		/// </summary>
		public bool CanSpecifyMapping => (IsPWMapped && CanHaveMappingByRole) || Role == FolderRole.SPACE;
        public bool IsMapped => !(Folder.MappedRepositoryFolder == null) ;
        /// <summary>
        /// Once a folder is mapped, its Repository is read without a null check.
        /// </summary>
        public bool IsPWMapped => IsMapped && Folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW ;
        public bool IsProjectShareMapped => IsMapped && Folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare;
        public bool IsPwOrShareMapped => IsPWMapped || IsProjectShareMapped;
        public bool CanHaveLocalBinding => Folder.FolderRole == FolderRole.CHECKOUTLOCAL;
		public bool CanHaveBinding => Folder.FolderRole != FolderRole.SPACE && Folder.FolderRole != FolderRole.PROJECT;

        public string MappedLocation
        {
	        get
	        {
		        // Project Share locations are shown in their converted form; other locations show
		        // LinkedPath as stored.
		        if (IsProjectShareMapped)
			        return Folder.LinkedPath.GetProjectSharePath();
		        else
			        return Folder.LinkedPath;
			}
         } 

        public string MappedLocationUI
        {
            get
            {
                var p = MappedLocation;
                // The "Path: " prefix is a fixed literal; only the "none" text is localized.
                return string.IsNullOrEmpty(p) ? "Path: " + LocalizedStrings.FolderEditorViewModel_Folder__none_ :  "Path: " +  p;
            }
        }

        private string _requiredMappingEnv;
        /// <summary>
        /// Lazily computed and cached. The browse commands reset the cache to null so the next read
        /// recomputes it. Reading it can log in to a connection.
        /// </summary>
        public string RequiredMappingEnvironment
        {
            get
            {
                if (_requiredMappingEnv != null)
                    return _requiredMappingEnv;

                // The "none" text is stored first, so every early return below both returns and
                // caches it; a failed login therefore also shows "none" until the cache is
                // cleared.
                _requiredMappingEnv = LocalizedStrings.FolderEditorViewModel_Folder__none_;
                
				if (!IsMapped)
					return _requiredMappingEnv;

				if (Folder.FolderRole == FolderRole.SPACE)
					return _requiredMappingEnv;

                if (Folder.MappedRepositoryFolder != null && Folder.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
                    return _requiredMappingEnv;

                // This lookup uses the ODMA id from Folder.GetFolder(), not the
                // MappedRepositoryFolder id used by the Folder setter and ApplyChangesToObject.
                var conn = Dms.Provider.GetConnectionByFolder(Folder.GetFolder().OdmaId);
                if (conn == null)
                    return _requiredMappingEnv;
                if (!conn.IsLoggedIn)
                    conn.Login();
                if (!conn.IsLoggedIn)
                    return _requiredMappingEnv;

                var env = Dms.Provider.Environment.GetFolderEnvironment(Folder.GetFolder().OdmaId, conn.Environments);
                if (env != null)
                    _requiredMappingEnv = env.Name;

                return _requiredMappingEnv;
            }
            // A private setter that also raises the change notification.
            private set
            {
                _requiredMappingEnv = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> RequiredMappingEnvironment));
            }
        }
		public bool NeedsMappingWithEnvironment => IsPWMapped && IsPWPublishFolder;

		/// <summary>
		/// Builds a new list on each read, with the sentinel always first. SPACE folders list
		/// folder-dialog mappings and every other role lists folder-attribute mappings.
		/// </summary>
		public List<Mapping> Mappings
        {
	        get
	        {

				var res = new List<Mapping>
				{
					_noMappingSelected
				};
				if (Folder.FolderRole == FolderRole.SPACE)
					res.AddRange(Project.Mappings.Where(m => m.Type == MappingType.FolderDialog));
				else
					res.AddRange(Project.Mappings.Where(m => m.Type == MappingType.FolderAttribute));

				return res;
            }
        }

		public bool IsPWPublishFolder => IsPWMapped && (Role == FolderRole.PDFFIN || Role == FolderRole.PDFOUT || Role == FolderRole.PUBLISH);
		public bool IsPwOrSharePublishFolder => IsPwOrShareMapped && (Role == FolderRole.PDFFIN || Role == FolderRole.PDFOUT || Role == FolderRole.PUBLISH);

		/// <summary>
		/// The same condition as IsPwOrSharePublishFolder.
		/// </summary>
		public bool CanHaveNameTemplate => (IsPWMapped || IsProjectShareMapped) && (Role == FolderRole.PDFFIN || Role == FolderRole.PDFOUT ||
		                                                                            Role == FolderRole.PUBLISH);

		public string MappingTooltip
		{
			get
			{
				// The publish tooltip takes precedence, so a SPACE folder never reaches it because
				// SPACE is not a publish role.
				if (IsPWPublishFolder)
					return LocalizedStrings.Mapping_to_be_used_for_mata_data_initialisation_in_documents_published_to_this_folder;
				else
				{
					if (Role == FolderRole.SPACE)
						return LocalizedStrings.WorkingFolderMappingTooltip;
					else
						return LocalizedStrings.LocationMappingTooltip;
				}
			}
		}
		private bool? _canChangeLocalCacheFolder;

		public bool CanChangeLocalCacheFolder
		{
			get
			{
				// Computed once and never reset here. It is true when no project item has an
				// attachment whose item sits in a folder with this folder's Id.
				if (!_canChangeLocalCacheFolder.HasValue)
					_canChangeLocalCacheFolder = !Project.ItemsFlat.Any(itm => itm.Attachments != null && itm.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.ParentFolder.Id == _folder.Id));
				return _canChangeLocalCacheFolder.Value;
			}
		}
		public FolderRole Role
        {
			get { return Folder.FolderRole; }
			set
			{
				// The role is stored first so that Mappings below is built for the new role. For
				// example, changing PUBLISH to SPACE swaps attribute mappings for dialog mappings,
				// so the attribute mapping chosen before is cleared.
				Folder.FolderRole = value;
                // If current mapping no longer valid, reset it
                if (_noMappingSelected != Mapping && !Mappings.Contains(Folder.AttributeMapping))
                    Mapping = _noMappingSelected;

				// No equality guard is used: every assignment re-raises all dependent
				// notifications.
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSpecifyMapping));
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RequiredMappingEnvironment));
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
		public Mapping Mapping
        {
			get { return Folder.AttributeMapping ?? _noMappingSelected; }
            set
            {
                // Storing null for the sentinel keeps "no mapping" out of the folder model.
                Folder.AttributeMapping = value == _noMappingSelected ? null : value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mapping));
            }
        }

        /// <summary>
        /// These caches back Locations and Location and are filled on first read.
        /// </summary>
        private List<RepositoryType> _locations;
		private RepositoryType _location;
		private bool _locationInitialized;

		/// <summary>
		/// Built once. ProjectShare is offered, and offered first, only when the project has a
		/// connect project id at the time of the first read.
		/// </summary>
		public List<RepositoryType> Locations
        {
	        get
	        {
		        if (_locations == null)
		        {
			        _locations = new List<RepositoryType>();
			        if (!string.IsNullOrEmpty(Project.ConnectProjectId))
				        _locations.Add(RepositoryType.ProjectShare);
			        _locations.Add(RepositoryType.PW);
			        _locations.Add(RepositoryType.MappedDrive);
			}
		        return _locations;
			}
        }

		public RepositoryType Location
		{
			get
			{
				// On first read the location is derived from the mapping. MappedDrive is set for
				// any mapping and then replaced by ProjectShare or PW when they match, so the last
				// matching check wins. An unmapped folder keeps the enum's default value.
				if (!_locationInitialized)
				{
					_locationInitialized = true;
					if (IsMapped)
						_location = RepositoryType.MappedDrive;
					if (IsProjectShareMapped)
						_location = RepositoryType.ProjectShare;
					if (IsPWMapped)
						_location = RepositoryType.PW;
				}
				return _location;
			}
			// The setter neither marks the value as initialized nor raises a notification, so a
			// value set before the first read is replaced by the derived one.
			set { _location = value; }
	}

		/// <summary>
		/// Every FolderRole value is offered, in enum order, as a new list on each read.
		/// </summary>
		public List<FolderRole> Roles => Enum.GetValues(typeof(FolderRole)).Cast<FolderRole>().ToList();

        public void ApplyChangesToObject()
		{
			// Nothing is applied unless content binding is on, a location is mapped and a
			// ProjectDocument is present; the local-folder step at the end is skipped too.
			if (!BindFolderContent)
				return;

			if (!IsMapped)
				return;

			if (ProjectDocument == null)
				return;

            if (IsPWMapped)
            {
                // PW content is populated only after a successful login, and MetaDataSource then
                // records whether the bound folder is a PW project.
                var conn = Dms.Provider.GetConnectionByFolder(Folder.MappedRepositoryFolder.RepositoryId);
                if (conn != null)
                {
                    if (!conn.IsLoggedIn)
                        conn.Login();

                    if (conn.IsLoggedIn)
                    {
	                    Project.PopulateDmsItems(Folder);
                        Folder.MappedRepositoryFolder.MetaDataSource = Dms.Provider.Folder.IsProject(Folder.MappedRepositoryFolder.RepositoryId);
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

            // Document mapping is reinitialised only for CHECKOUTLOCAL folders whose local folder
            // was assigned in this editor.
            if (Folder.FolderRole == FolderRole.CHECKOUTLOCAL && MappedLocalFolderChanged)
            {
                ProjectDocument.ReinitialiseDocumentMapping(true);
            }

        }

        /// <summary>
        /// Set by the MappedLocalFolder setter and never cleared in this class.
        /// </summary>
        public bool MappedLocalFolderChanged { get; set; }
        public string MappedLocalFolder
        {
            get
            {
                return Folder.MappedLocalFolder;
            }
            set
            {
                // With no equality guard, assigning the same path still marks the local folder as
                // changed.
                Folder.MappedLocalFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocalFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsBindingSpecified));
                MappedLocalFolderChanged = true;
            }
        }
        public bool UsesMappedLocalFolder
        {
            get
            {
                return Folder.UsesMappedLocalFolder;
            }
            set
            {
                Folder.UsesMappedLocalFolder = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => UsesMappedLocalFolder));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NeedsBindingSpecified));
            }
        }

		/// <summary>
		/// Reports the case where the folder's bound location cannot be reached.
		/// </summary>
		public bool CannotResolveLocation => Folder.GetBoundLocationState() == BoundLocationState.NotAvailable;

		public void BrowseBindingCmdExecute(object parameter)
        {
            var fldd = new System.Windows.Forms.FolderBrowserDialog();
            fldd.SelectedPath = MappedLocalFolder;
            if (fldd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The path is stored before UsesMappedLocalFolder is switched on; both setters
                // raise NeedsBindingSpecified.
                MappedLocalFolder = fldd.SelectedPath;
                UsesMappedLocalFolder = true;
            }
        }

        public bool BrowseBindingCmdCanExecute(object parameter)
        {
            return true;
        }

        public string FolderEnvironment { get; set; }

        public bool CanChangeRole 
		{
            get
            {
	            // A FOLDER inside a FOLDER may always change its role; any other folder may change
	            // it only while it has no subfolders and no items.
	            if (Folder.ParentFolder != null && Folder.ParentFolder.FolderRole == FolderRole.FOLDER && Folder.FolderRole == FolderRole.FOLDER)
		            return true;
				return !Folder.Folders.Any() && (!Folder.Items.Any());
            }
        }
        public bool NeedsBindingSpecified
        {
            get
            {
                // Only CHECKOUTLOCAL folders need a binding. One that does not use a mapped local
                // folder, or has an empty path, still needs it; for example UsesMappedLocalFolder
                // true with an empty path returns true.
                return Role == FolderRole.CHECKOUTLOCAL && (!UsesMappedLocalFolder || string.IsNullOrEmpty(MappedLocalFolder));
            }
        }

        private bool _isPopupOpened;
        public bool IsPopupOpened
        {
            get { return _isPopupOpened; }
            set
            {
                // The equality guard avoids raising a notification when the value has not changed.
                if (_isPopupOpened == value)
                    return;
                _isPopupOpened = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> IsPopupOpened));
            }
        }

		private bool _noParametersSource;
		public bool NoParametersSource
		{
			get { return _noParametersSource; }
			set
			{
				if (_noParametersSource == value)
					return;
				_noParametersSource = value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NoParametersSource));
			}
		}
		private IEnumerable<CategoryNodeVm> _paramRoot;
		public IEnumerable<CategoryNodeVm> Parameters
		{
			get
			{
				// Without a provider, the getter flags NoParametersSource and returns null on
				// every read, and nothing is cached.
				if (ParameterProvider == null)
				{
					NoParametersSource = true;
					return null;
				}

				if (_paramRoot != null)
					return _paramRoot;

				// The category tree is built once and cached, so later changes to the provider's
				// categories are not shown.
				_paramRoot = ParameterProvider.Categories.Select(c => new CategoryNodeVm(null, c)).ToList();

				// Setting this raises its own change notification from inside the Parameters
				// getter.
				NoParametersSource = !_paramRoot.Any();
				return _paramRoot;
			}
		}
	}
}
