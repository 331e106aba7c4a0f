/*
 * Backs an editor for one project item: it exposes the item's name, tags and pick lists, and lets
 * the user bind the item to a document chosen from Project Share, a PW repository through
 * Dms.Provider, or the file system. Each browse command checks the pick with
 * ProjectExtenstions.CanSetRepositoryId, replaces Item.Document with a new reference, clears the
 * item's attachments and raises change notifications for the properties that depend on the
 * binding. OnLoad checks on background tasks whether the bound document can be reached, storing
 * the outcome in LocationState, _cannotResolveLocation and _anotherRevitTooltip, which
 * CannotResolveLocation and AvailableOnAnotherRevit then combine. Item and ProjectDocument must be
 * set before any member is used, since almost every member dereferences them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Documents;
using Microsoft.Win32;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using SolriLia;
using ProjectWise.Integrations.Common.Utils;
using File = PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation.Editors
{
    public class ItemEditorViewModel : PropertyObservable
    {
        /// <summary>
        /// Cache for Locations, built on the first read and kept for the life of the view model.
        /// </summary>
        private List<RepositoryType> _locations = null;
        private RepositoryType _location;
        /// <summary>
        /// Set on the first read of Location so the default is worked out from the binding only
        /// once.
        /// </summary>
        private bool _locationInitialized;
        /// <summary>
        /// Written by OnLoad from the availability check; read by CannotResolveLocation and
        /// AvailableOnAnotherRevit.
        /// </summary>
        private bool _cannotResolveLocation;
        /// <summary>
        /// Put in front of a version value when the tooltip names the Revit version that can open
        /// the document.
        /// </summary>
        private const string _revitPrefix = "Revit ";
        public ProjectItem Item { get; set; }
        public ProjectDocument ProjectDocument { get; set; }
        /// <summary>
        /// Stays empty unless OnLoad finds a supported Revit version, other than the running one,
        /// for which the document is available.
        /// </summary>
        private string _anotherRevitTooltip = string.Empty;
        public ItemEditorViewModel()
        {
            // RelayCommand takes the can-execute delegate first and the execute delegate second.
            BrowsePwCmd = new RelayCommand(BrowsePwCmdCanExecute, BrowsePwCmdExecute);
            BrowseLocalCmd = new RelayCommand(BrowseLocalCmdCanExecute, BrowseLocalCmdExecute);
            BrowseConnectCmd = new RelayCommand(BrowseConnectCmdCanExecute, BrowseConnectCmdExecute);
            BindCmd = new RelayCommand(PushBindingCmdCanExecute, PushBindingCmdExecute);
        }

        public RelayCommand BindCmd { get; set; }
        public RelayCommand BrowsePwCmd { get; set; }
        public RelayCommand BrowseLocalCmd { get; set; }
        public RelayCommand BrowseConnectCmd { get; set; }

        public bool CanChangeBinding
        { 
            get
            {
                // Revit server items are never rebindable; any other item is, unless its parent
                // folder fills itself with bound content.
                return Item.IsRevitServerItem() ? false : Item.ParentFolder==null || !Item.ParentFolder.PopulateWithBoundContent;
            }
        }

        public bool CanEditName
        {
            get
            {
                // Name is editable only for an item bound to none of the local, Project Share or
                // PW locations, and never for a Revit server item.
                return Item.IsRevitServerItem()? false : !Item.IsLocallyMapped && !Item.IsProjectShareMapped && !Item.IsPwMapped;
            }
        }
        /// <summary>
        /// Decides whether item may be bound to repositoryId; the checks run in order and the first
        /// one that applies decides the result.
        /// </summary>
        public bool CanSetRepositoryId(ProjectItem item, string repositoryId)
        {
            //no folder - no other item bound to repositoryId.
            if (null == item.ParentFolder)
            {
                return true;
            }
            //other item in folder - cannot bind to the same document
            if (item.ParentFolder.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id))
            {
                return false;
            }
            //exchange file - cannot be bound existing Revit document id, cos it is used as basis for exchange file.
            if (item.ParentFolder.FolderRole == FolderRole.Exchange)
            {
                return !item.ParentFolder.Project.Folders.Where(f=>f.FolderRole==FolderRole.Exchange).Any(f=>f.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == item.Document.RepositoryId && itm.Id != item.Id));  
            }
            //all ok
            return true;
        }
        public void BrowseConnectCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // An empty user name from the connection client is taken to mean no login, so the
                // picker is not opened.
                if (string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_You_are_not_logged_in_to_CONNECTION_Client_,
                        LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                var pb = new Browsers.ProjectShareBrowser
                {
                    ProjectShareVM = new Browsers.ProjectShareVM(ProjectDocument.Project) { ForFileSelection = true, Title = LocalizedStrings.ItemEditorViewModel_BrowseConnectCmdExecute_Select_Project_Share_Document }
                };
                if (pb.ShowDialog() == true)
                {
                    var file = pb.SelectedItem as File;
                    // Rejects a document already bound by another item, before Name or
                    // Item.Document are touched, so a refused pick leaves the item as it was.
                    if (!ProjectExtenstions.CanSetRepositoryId(Item, file.IdString))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // Name is set first; its setter raises Name and OkEnabled itself, so those are
                    // not in the notification list below.
                    Name = file.Name;
                    // A new reference replaces the old one outright, so fields such as DmsVersion
                    // keep whatever value the item already had.
                    Item.Document = new RepositoryObjectRef()
                    {
                        Repository = new Repository()
                        {
                            RepositoryType = RepositoryType.ProjectShare,
                        },
                        RepositoryId = file.IdString,
                        RepositoryPath = file.Path,
                        OriginalName = file.Name
                    };
                    // ParentRepositoryId is only set when the Project Share file has a parent;
                    // otherwise it is left as the new reference's default.
                    if (file.Parent != null)
                    {
                        Item.Document.ParentRepositoryId = file.Parent.IdString;
                    }

                    if (Item.Attachments != null)
                    {
                        Item.Attachments.Clear();//item will search the parent object and use it's attachments off
                    }
                    // These properties all read Item.Document, so each is re-raised for the view
                    // to refresh after the rebinding.
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanEditName));
                }
            }
        }

        public bool BrowseConnectCmdCanExecute(object parameter)
        {
            // Project Share binding needs a connection project id on the project, a parent folder,
            // and a folder that is not an Exchange folder.
            return !string.IsNullOrEmpty(ProjectDocument.Project.ConnectProjectId) && null != Item.ParentFolder && Item.ParentFolder.FolderRole != FolderRole.Exchange;
        }
        public void BrowsePwCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                bool enabled = true;
                // When the item is already bound to PW, the picker opens in the parent folder of
                // the current document; otherwise no folder is passed.
                string folderId = IsPWMapped ? Dms.Provider.DocumentInfo.GetParentFolder(Item.Document.RepositoryId) : null;
                string id;
                DmsApi.DmsDialogResult rslt = Dms.Provider.UI.SelectDocument(LocalizedStrings.ItemEditorViewModel_BrowsePwCmdExecute_Select_document_to_link, null, folderId, false, true, ref enabled, out id);
                if (rslt == DmsApi.DmsDialogResult.OK)
                {
                    // id comes from the picker's out parameter and is only used when the dialog
                    // returned OK.
                    if (!ProjectExtenstions.CanSetRepositoryId(Item, id))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    var fn = Dms.Provider.DocumentInfo.GetFileName(id);
                    Name = Dms.Provider.DocumentInfo.GetName(id);
                    Item.Document = new RepositoryObjectRef()
                    {
                        Repository = new Repository()
                        {
                            RepositoryType = RepositoryType.PW,
                        },
                        RepositoryId = id,
                        RepositoryPath = Dms.Provider.DocumentInfo.GetMoniker(id),
                        OriginalName = Path.GetFileName(fn),
                        ParentRepositoryId = Dms.Provider.DocumentInfo.GetOriginalDocument(id)

                    };
                    // The DMS version is stored on the item, not on the reference, and is only
                    // refreshed by this PW path.
                    Item.DmsVersion = Dms.Provider.DocumentInfo.GetVersion(id);

                    if (Item.Attachments != null)
                    {
                        Item.Attachments.Clear();//item will search the parent object and use it's attachments off
                    }
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanEditName));
                }
            }
        }

        public bool BrowsePwCmdCanExecute(object parameter)
        {
            return true;
        }
        public void BrowseLocalCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                var dlg = new OpenFileDialog
                {
                    Multiselect = false,
                    Title = LocalizedStrings.ItemEditorViewModel_BrowsePwCmdExecute_Select_document_to_link
                };
                dlg.Multiselect = false;
                // Only a Path-bound item gives the dialog a starting point, taken from the current
                // RepositoryId.
                if (IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.Path)
                {
                    dlg.InitialDirectory = Item.Document.RepositoryId;
                }
                if (dlg.ShowDialog() == true)
                {
                    // The picked path goes through GetNetworkPathFromMappedDrivePath before the
                    // duplicate check, so both the check and the stored id use that converted
                    // form, while Name keeps the file name as picked.
                    string id = dlg.FileName.GetNetworkPathFromMappedDrivePath();
                    if (!ProjectExtenstions.CanSetRepositoryId(Item, id))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    Name = Path.GetFileName(dlg.FileName);
                    Item.Document = new RepositoryObjectRef()
                    {
                        Repository = new Repository()
                        {
                            RepositoryType = RepositoryType.Path
                        },
                        RepositoryId = id,
                        RepositoryPath = id,
                        OriginalName = Name,
                    };
                    
                    if (Item.Attachments != null)
                    {
                        Item.Attachments.Clear();//item will search the parent object and use it's attachments off
                    }
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPWMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Mappings));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanEditName));
                }
            }
        }

        public bool BrowseLocalCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Runs the availability check without blocking the UI; IsChecking is raised around the
        /// whole check so the view can show progress, and it is cleared on both the normal and the
        /// failing path.
        /// </summary>
        public async void OnLoad()
        {
            LocationState = BoundLocationState.Unknown;
            IsChecking = true;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsChecking));
            var thisRevit=AppUtils.GetRevitVersionYear();
            try
            {
                // Non-Revit-server bindings need one check; Revit server bindings are checked once
                // per supported Revit version, each awaited in turn.
                if (Item.Document.Repository.RepositoryType != RepositoryType.RevitServer)
                {
                    await Task.Run(() =>
                    {
                        // LocationState and the notifications are set inside the background task,
                        // so the raised events come from a pool thread.
                        LocationState = ProjectExtenstions.GetBoundLocationState(Item);
                        _cannotResolveLocation = LocationState == BoundLocationState.NotAvailable;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    });
                }
                else
                {
                    // Example: supported versions 2019 and 2020, running 2020, both Available. The
                    // 2019 pass sets the tooltip and leaves LocationState Unknown, so
                    // _cannotResolveLocation is true and AvailableOnAnotherRevit is true; the 2020
                    // pass sets Available, _cannotResolveLocation becomes false, and
                    // CannotResolveLocation and AvailableOnAnotherRevit are both false.
                    foreach (var revitVer in ProjectPlugin.RevitServer.RevitServerProvider.SupportedVersions)
                    {
                        await Task.Run(() =>
                        {
                            var state = ProjectExtenstions.GetBoundRevitLocationState(Item, revitVer);
                            // NotAvailable is only recorded while the state is still Unknown, so
                            // it never overwrites Available found for an earlier version.
                            if (state == BoundLocationState.NotAvailable && LocationState == BoundLocationState.Unknown)
                            {
                                LocationState = BoundLocationState.NotAvailable;
                            }

                            if (state == BoundLocationState.Available && LocationState != BoundLocationState.Available)
                            {
                                // Availability counts fully only for the running Revit version;
                                // for any other version it just fills the tooltip, and a later
                                // such version overwrites an earlier one.
                                if (thisRevit == revitVer)
                                {
                                    LocationState = BoundLocationState.Available;
                                }
                                else
                                {
                                    _anotherRevitTooltip = string.Format(LocalizedStrings.AvailableFor_0, _revitPrefix + revitVer);
                                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AnotherRevitTooltip));
                                }
                            }

                            // Unlike the single-check path, Unknown also counts as unresolved
                            // here, which is the case when only other Revit versions had the
                            // document.
                            _cannotResolveLocation = (LocationState == BoundLocationState.NotAvailable || LocationState == BoundLocationState.Unknown);
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AvailableOnAnotherRevit));
                        });
                    }
                }
                IsChecking = false;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsChecking));
            }
            catch
            {
                IsChecking = false;
                // On failure only NotAvailable counts as unresolved, and LocationState keeps
                // whatever the last finished step set.
                _cannotResolveLocation = LocationState == BoundLocationState.NotAvailable;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsChecking));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AvailableOnAnotherRevit));
            }
        }

        public bool PushBindingCmdCanExecute(object parameter)
        {
            return true;
        }
        public void PushBindingCmdExecute(object parameter)
        {
            // Opens the picker that matches the chosen location type, still honouring its
            // can-execute rule; RevitServer and any other value do nothing.
            switch (_location)
            {
                case RepositoryType.ProjectShare:
                    if (BrowseConnectCmdCanExecute(null))
                    {
                        BrowseConnectCmdExecute(null);
                    }
                    break;
                case RepositoryType.PW:
                    if (BrowsePwCmdCanExecute(null))
                    {
                        BrowsePwCmdExecute(null);
                    }
                    break;
                case RepositoryType.Path:
                    if (BrowseLocalCmdCanExecute(null))
                    {
                        BrowseLocalCmdExecute(null);
                    }
                    break;
                case RepositoryType.RevitServer:
                    break;
            }
        }
        public List<RepositoryType> Locations
        {
            get
            {
                // Project Share is offered only if its command could run when the list was first
                // built; PW and Path are always offered, in that order after it.
                if (null == _locations)
                {
                    _locations = new List<RepositoryType>();
                    if (BrowseConnectCmdCanExecute(null))
                    {
                        _locations.Add(RepositoryType.ProjectShare);
                    }
                    _locations.Add(RepositoryType.PW);
                    _locations.Add(RepositoryType.Path);
                }
                return _locations;
            }
        }

        public RepositoryType Location
        {
            get
            {
                // The checks run in order and later ones win: any bound document starts as Path
                // and is overridden by ProjectShare or PW, so a binding of another type, such as
                // RevitServer, shows as Path; an unbound item keeps the enum default.
                if (!_locationInitialized)
                {
                    _locationInitialized = true;
                    if (IsMapped)
                    {
                        _location = RepositoryType.Path;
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
            set { _location = value; }
        }

        public BoundLocationState LocationState { get; private set; }

        public bool CannotResolveLocation
        {
            // Because AvailableOnAnotherRevit already requires _cannotResolveLocation, this is
            // true only when the location is unresolved and no other Revit version was found to
            // have the document.
            get { return !AvailableOnAnotherRevit && _cannotResolveLocation; }
        }

        public bool IsChecking { get; private set; }
        public bool IsMapped
        {
            // Any non-null document reference counts as mapped, whatever its repository type.
            get { return Item.Document != null; }
        }

        public bool IsPWMapped
        {
            get { return IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.PW; }
        }

        public bool IsProjectShareMapped
        {
            get { return IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.ProjectShare; }
        }

        public string MappedLocation
        {
            // Project Share links are shown through GetProjectSharePath; all other bindings show
            // LinkedPath unchanged.
            get { return IsProjectShareMapped? Item.LinkedPath.GetProjectSharePath():Item.LinkedPath; }
        }

        public string MappedLocationUI
        {
            get
            {
                var p = MappedLocation;
                // Null or empty locations are shown as the localized none text.
                return string.IsNullOrEmpty(p) ? LocalizedStrings.FolderEditorViewModel_Folder__none_ : p;
            }
        }

        public string AnotherRevitTooltip
        {
            get
            {
                return _anotherRevitTooltip;
            }
        }

        public bool AvailableOnAnotherRevit
        {
            get
            {
                // True only when the current version cannot resolve the document but OnLoad
                // recorded another Revit version that can.
                return _cannotResolveLocation && !string.IsNullOrEmpty(_anotherRevitTooltip);
            }
        }

        public List<Mapping> Mappings
        {
            get
            {
                // Built anew on each read: a null entry first, then the project's Submittal
                // mappings in their stored order.
                List<Mapping> mapping = new List<Mapping>();
                mapping.Add(null);
                mapping.AddRange(ProjectDocument.Project.Mappings.Where(m => m.Type == MappingType.Submittal));
                return mapping;
            }
        }

        public List<DisciplineType> Disciplines
        {
            // Enum.GetValues returns one entry per declared name, so Distinct drops repeats where
            // two names share a value; the same holds for the three lists below.
            get { return ((DisciplineType[])Enum.GetValues(typeof(DisciplineType))).Distinct().ToList(); }
        }

        public List<Phase> Phases
        {
            get { return ((Phase[])Enum.GetValues(typeof(Phase))).Distinct().ToList(); }
        }

        public List<InformationType> Types
        {
            get { return ((InformationType[])Enum.GetValues(typeof(InformationType))).Distinct().ToList(); }
        }

        public List<Suitability> Suitabilities
        {
            get { return ((Suitability[])Enum.GetValues(typeof(Suitability))).Distinct().ToList(); }
        }

        public string Tags
        {
            get
            {
                // Tags are joined with a comma and space, e.g. ["a","b"] gives "a, b"; an empty
                // tag list gives an empty string.
                return !Item.ItemTags.Any() ? "" : Item.ItemTags.Aggregate((current, next) => current + ", " + next);
            }

            set
            {
                // Splitting keeps empty pieces, e.g. "a,, b" becomes ["a","","b"], and an empty
                // string gives one empty tag.
                Item.ItemTags = value.Split(',').Select(t => t.Trim()).ToList();
            }
        }
        public bool OkEnabled
        {
            // Re-evaluated by the view whenever Name raises its change, since the Name setter also
            // raises OkEnabled.
            get { return !string.IsNullOrEmpty(Name); }
        }
        public string Name
        {
            get { return Item.Name; }
            set
            {
                // Returning on an unchanged value avoids raising Name and OkEnabled when nothing
                // changed.
                if (Item.Name == value)
                {
                    return;
                }
                Item.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            }
        }
    }
}
