/*
 * Edits a single ProjectItem: the user binds it to a document chosen from the Dms provider, from a
 * Project Share browser or from the local file system, and edits its name and tags. Each browse
 * path checks the chosen id with Item.CanSetRepositoryId, replaces Item.Document with a new
 * RepositoryObjectRef, clears the item's attachments and raises change notifications for every
 * property derived from the binding. OnLoad runs on a background task to work out whether the
 * bound location can be resolved; for Revit server items it checks each supported Revit version in
 * turn. Item and ProjectDocument must be assigned before the commands or most properties are used,
 * because almost every member dereferences them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.IO;
using System.Xml.Serialization;
using Microsoft.Win32;
using PwdiProject;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentation.Messages;

using SolriLia;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentationDms;
using DmsApi;
namespace PwdiProjectPresentation.Editors
{
    public class ItemEditorViewModel : PropertyObservable
    {
        /// <summary>
        /// Joined with a version value to build the text of the AnotherRevitTooltip, e.g. "Revit "
        /// + 2021.
        /// </summary>
        private const string _revitPrefix = "Revit ";
        public ProjectItem Item { get; set; }
        public SolriLia.ProjectDocument ProjectDocument { get; set; }
        /// <summary>
        /// Stays empty until OnLoad finds the Revit server location available for a version other
        /// than the running one; AvailableOnAnotherRevit tests whether it is non-empty.
        /// </summary>
        private string _anotherRevitTooltip = string.Empty;
        /// <summary>
        /// Each RelayCommand takes the can-execute delegate first and the execute delegate second.
        /// </summary>
        public ItemEditorViewModel()
        {
            BrowsePwCmd = new RelayCommand(BrowsePwCmdCanExecute, BrowsePwCmdExecute);
            BrowseLocalCmd = new RelayCommand(BrowseLocalCmdCanExecute, BrowseLocalCmdExecute);
            BrowseConnectCmd = new RelayCommand(BrowseConnectCmdCanExecute, BrowseConnectCmdExecute);
            BindCmd = new RelayCommand(PushBindingCmdCanExecute, PushBindingCmdExecute);
        }

        public RelayCommand BindCmd { get; set; }
        public RelayCommand BrowsePwCmd { get; set; }
        public RelayCommand BrowseLocalCmd { get; set; }
        public RelayCommand BrowseConnectCmd { get; set; }

        /// <summary>
        /// A Revit server item can never be rebound, and neither can an item whose parent folder
        /// fills itself from bound content; an item with no parent folder can always be rebound.
        /// </summary>
        public bool CanChangeBinding => !Item.IsRevitServerItem() && (Item.ParentFolder == null || !Item.ParentFolder.PopulateWithBoundContent);

        /// <summary>
        /// Renaming is only allowed while the item has no Revit server, local, Project Share or Dms
        /// binding, so binding a document locks the name.
        /// </summary>
        public bool CanEditName => !Item.IsRevitServerItem() && !Item.IsLocallyMapped && !Item.IsProjectShareMapped && !Item.IsPwMapped;

        /// <summary>
        /// Returns false when another item with a different Id already points at repositoryId,
        /// first within the same folder and then, for Shared folders, across all Shared folders in
        /// the project; an item with no parent folder always passes.
        /// </summary>
        public bool CanSetRepositoryId(ProjectItem item, string repositoryId)
        {
            if (item.ParentFolder == null)
            {
                return true;
            }

            // Excluding the item's own Id means rebinding an item to the document it already holds
            // is accepted.
            if (item.ParentFolder.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id))
            {
                return false;
            }

            // Example: items A and B sit in two different Shared folders and A holds id "x";
            // binding B to "x" passes the same-folder check but fails here.
            if (item.ParentFolder.FolderRole == FolderRole.Shared)
            {
                return !item.ParentFolder.Project.Folders.Where(f => f.FolderRole == FolderRole.Shared).Any(f => f.Items.Any(itm => itm.Document != null 
                    && itm.Document.RepositoryId == repositoryId && itm.Id != item.Id));
            }

            return true;
        }
        /// <summary>
        /// Requires a logged-in Connect user and shows a file-selection Project Share browser
        /// scoped to the current project; only a confirmed dialog changes the binding.
        /// </summary>
        public void BrowseConnectCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                if (string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.FolderEditorViewModel_BrowseConnectCmdExecute_You_are_not_logged_in_to_CONNECTION_Client_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                var browser = new ProjectShareBrowser()
                {
                    ProjectShareVM = new ProjectShareVM(ProjectDocument.Project)
                    {
                        ForFileSelection = true,
                        Title = LocalizedStrings.ItemEditorViewModel_BrowseConnectCmdExecute_Select_Project_Share_Document
                    },
                };
                // ShowDialog returns a nullable bool, so a null result counts the same as Cancel.
                if (browser.ShowDialog() ?? false)
                {
                    // The selected item is read as a Project Share file, and its IdString becomes
                    // the repository id that is checked for duplicates.
                    var result = browser.SelectedItem as ProjectShare.File;
                    if (!Item.CanSetRepositoryId(result.IdString))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // Setting Name goes through the property setter, so the Name and OkEnabled
                    // notifications fire before the binding itself changes.
                    Name = result.Name;
                    Item.Document = new RepositoryObjectRef
                    {
                        Repository = new Repository { RepositoryType = RepositoryType.ConnectDocument },
                        RepositoryId = result.IdString,
                        RepositoryPath = result.Path,
                        OriginalName = result.Name
                    };
                    // The parent id is recorded only when the selected file has a parent;
                    // otherwise ParentRepositoryId keeps its default.
                    if (result.Parent != null)
                    {
                        Item.Document.ParentRepositoryId = result.Parent.IdString;
                    }

                    // Attachments are dropped whenever the binding is replaced; the
                    // null-conditional call lets an item without an attachment list pass through.
                    Item.Attachments?.Clear();

                    // Every one of these properties reads Item.Document, so all of them are raised
                    // so that the bound controls refresh; CanEditName becomes false now that the
                    // item is mapped.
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

        /// <summary>
        /// Connect browsing needs a Connect project id and an item in a folder that is not Shared;
        /// the same test decides whether ConnectDocument appears in Locations.
        /// </summary>
        public bool BrowseConnectCmdCanExecute(object parameter)
        {
            return !string.IsNullOrEmpty(ProjectDocument.Project.ConnectProjectId) &&
                Item.ParentFolder != null && Item.ParentFolder.FolderRole != FolderRole.Shared;
        }

        /// <summary>
        /// Uses the Dms provider's document picker; the chosen document id is then expanded through
        /// DocumentInfo into the name, moniker, file name, original document and version.
        /// </summary>
        public void BrowsePwCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                var bStatus = true;

                // When the item is already bound through Dms, the picker opens in the parent
                // folder of the current document; otherwise no start folder is passed.
                var parentPath = IsPWMapped
                    ? Dms.Provider.DocumentInfo.GetParentFolder(Item.Document.RepositoryId)
                    : null;

                string result;
                // Any result other than Cancel continues, with result holding the selected
                // document id.
                if (Dms.Provider.UI.SelectDocument(LocalizedStrings.ItemEditorViewModel_BrowsePwCmdExecute_Select_document_to_link, null, parentPath, false, true, out bStatus, out result) == DmsDialogResult.Cancel)
                {
                    return;
                }

                if (!Item.CanSetRepositoryId(result))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // The file name comes from the provider, but only its last path segment is stored
                // as OriginalName, while the displayed Name comes from GetName and may differ from
                // it.
                var f = Dms.Provider.DocumentInfo.GetFileName(result);

                Name = Dms.Provider.DocumentInfo.GetName(result);
                Item.Document = new RepositoryObjectRef
                {
                    Repository = new Repository { RepositoryType = RepositoryType.PW },
                    RepositoryId = result,
                    RepositoryPath = Dms.Provider.DocumentInfo.GetMoniker(result),
                    OriginalName = Path.GetFileName(f),
                    ParentRepositoryId = Dms.Provider.DocumentInfo.GetOriginalDocument(result)
                };
                // The document version is stored on the item itself, next to the new Document
                // reference.
                Item.DmsVersion = Dms.Provider.DocumentInfo.GetVersion(result);

                Item.Attachments?.Clear();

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

        public bool BrowsePwCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Binds the item to a local file: the picked path is converted with
        /// GetNetworkPathFromMappedDrivePath and used as both id and path.
        /// </summary>
        public void BrowseLocalCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                var dialog = new OpenFileDialog
                {
                    Multiselect = false,
                    Title = LocalizedStrings.ItemEditorViewModel_BrowsePwCmdExecute_Select_document_to_link
                };
                dialog.Multiselect = false;
                // For an existing local binding, RepositoryId holds the file path, and the dialog
                // is told to start from that value.
                if (IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.LocalFile)
                {
                    dialog.InitialDirectory = Item.Document.RepositoryId;
                }

                if (dialog.ShowDialog() ?? false)
                {
                    Name = Path.GetFileName(dialog.FileName);
                    // The duplicate check and the stored id both use the converted path, so
                    // different items are compared through the same conversion.
                    var localPath = DmsExtenstions.GetNetworkPathFromMappedDrivePath(dialog.FileName);
                    if (!Item.CanSetRepositoryId(localPath))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.CannotBindBecauseIncluded, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    Item.Document = new RepositoryObjectRef
                    {
                        Repository = new Repository { RepositoryType = RepositoryType.LocalFile },
                        RepositoryId = localPath,
                        RepositoryPath = localPath,
                        OriginalName = this.Name
                    };
                    Item.Attachments?.Clear();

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
        /// async void, so callers cannot await it and errors never leave it; the catch block below
        /// handles every failure. LocationState is reset to Unknown and IsChecking is raised first
        /// so the UI shows the check in progress.
        /// </summary>
        public async void OnLoad()
        {
            LocationState = BoundLocationState.Unknown;
            IsChecking = true;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsChecking));

            var thisRevit = AppUtils.GetRevitVersionYear();
            try
            {
                // If Item.Document is null, this line throws, and the catch block clears
                // IsChecking.
                if (Item.Document.Repository.RepositoryType != RepositoryType.RevitServer)
                {
                    // A single background call decides the state; only NotAvailable marks the
                    // location as unresolved, so Unknown is treated as resolvable on this path.
                    await Task.Run(() =>
                    {
                        LocationState = Item.GetBoundLocationState();
                        _cannotResolveLocation = LocationState == BoundLocationState.NotAvailable;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CannotResolveLocation));
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappedLocationUI));
                    });
                }
                else
                {
                    // Versions are checked one at a time because each task is awaited before the
                    // next starts. Example with running version 2022 and versions 2021 then 2022:
                    // if 2021 is not available, the state becomes NotAvailable; if 2022 is
                    // available, it becomes Available.
                    foreach (var revitVer in ProjectPlugin.RevitServer.RevitServerProvider.SupportedVersions)
                    {
                        await Task.Run(() =>
                        {
                            var revitLocationState = Item.GetBoundRevitLocationState(revitVer);
                            // NotAvailable replaces only Unknown, so a later unavailable version
                            // never downgrades a state that an earlier version already set.
                            if (revitLocationState == BoundLocationState.NotAvailable && LocationState == BoundLocationState.Unknown)
                            {
                                LocationState = BoundLocationState.NotAvailable;
                            }

                            // A version that is available but not the running one only sets the
                            // tooltip, and the state stays as it was. Example: running 2022 with
                            // only 2021 available leaves NotAvailable and gives a "Revit 2021"
                            // tooltip, so AvailableOnAnotherRevit is true. If several such
                            // versions are available, the last one checked wins.
                            if (revitLocationState == BoundLocationState.Available && LocationState != BoundLocationState.Available)
                            {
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

                            // Unlike the non-Revit path, Unknown also counts as unresolved here,
                            // for instance when no supported version reported anything.
                            _cannotResolveLocation = LocationState == BoundLocationState.NotAvailable || LocationState == BoundLocationState.Unknown;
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

        /// <summary>
        /// Switches on the backing field rather than the Location getter, so it acts on the value
        /// Location last held. A value other than the three listed cases does nothing.
        /// </summary>
        public void PushBindingCmdExecute(object parameter)
        {
            switch (_location)
            {
                case RepositoryType.ConnectDocument:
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
                case RepositoryType.LocalFile:
                    if (BrowseLocalCmdCanExecute(null))
                    {
                        BrowseLocalCmdExecute(null);
                    }
                    break;
            }
        }
        /// <summary>
        /// Built on first read and cached, so ConnectDocument is offered first only if Connect
        /// browsing was allowed at that moment; later changes to the project are not reflected.
        /// </summary>
        private List<RepositoryType> _locations;
        public List<RepositoryType> Locations
        {
            get
            {
                if (_locations == null)
                {
                    _locations = new List<RepositoryType>();
                    if (BrowseConnectCmdCanExecute(null))
                    {
                        _locations.Add(RepositoryType.ConnectDocument);
                    }
                    _locations.Add(RepositoryType.PW);
                    _locations.Add(RepositoryType.LocalFile);
                }
                return _locations;
            }
        }
        private RepositoryType _location;
        private bool _locationInitialized;
        /// <summary>
        /// The first read derives the value from the current binding, and later tests override
        /// earlier ones, so PW beats Project Share, which beats local. Because IsMapped is true for
        /// any document, an item bound to some other repository type, such as a Revit server,
        /// starts as LocalFile, and an unmapped item keeps the enum default.
        /// </summary>
        public RepositoryType Location
        {
            get
            {
                if (!_locationInitialized)
                {
                    _locationInitialized = true;
                    if (IsMapped)
                    {
                        _location = RepositoryType.LocalFile;
                    }
                    if (IsProjectShareMapped)
                    {
                        _location = RepositoryType.ConnectDocument;
                    }
                    if (IsPWMapped)
                    {
                        _location = RepositoryType.PW;
                    }
                }
                return _location;
            }
            set
            {
                _location = value;
            }
        }

        private bool _cannotResolveLocation;
        public BoundLocationState LocationState { get; private set; }
        /// <summary>
        /// When the document is available for another Revit version, this reports false so the UI
        /// can show the tooltip instead of an error.
        /// </summary>
        public bool CannotResolveLocation => !AvailableOnAnotherRevit && _cannotResolveLocation;

        public bool IsChecking { get; private set; }

        public bool IsMapped => Item.Document != null;

        public bool IsPWMapped => IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.PW;

        public bool IsProjectShareMapped => IsMapped && Item.Document.Repository.RepositoryType == RepositoryType.ConnectDocument;

        /// <summary>
        /// Project Share bindings convert LinkedPath with GetProjectSharePath before display; other
        /// bindings show LinkedPath unchanged.
        /// </summary>
        public string MappedLocation => IsProjectShareMapped ? Item.LinkedPath.GetProjectSharePath() : Item.LinkedPath;

        public string MappedLocationUI
        {
            get
            {
                var loc = MappedLocation;
                // An empty or null location is shown as the localized "none" text.
                return string.IsNullOrEmpty(loc) ? LocalizedStrings.FolderEditorViewModel_Folder__none_ : loc;
            }
        }

        public string AnotherRevitTooltip => _anotherRevitTooltip;

        /// <summary>
        /// True only when the location did not resolve and OnLoad recorded a version for which it
        /// is available.
        /// </summary>
        public bool AvailableOnAnotherRevit => _cannotResolveLocation && !string.IsNullOrEmpty(_anotherRevitTooltip);

        public List<Mapping> Mappings
        {
            get
            {
                // The leading null entry gives the selector a "no mapping" choice; after it come
                // only the project's LinkedItemType mappings, and a new list is built on every
                // read.
                var linkableMappings = new List<Mapping> { null };
                linkableMappings.AddRange(ProjectDocument.Project.Mappings.Where(m => m.Type == MappingType.LinkedItemType));

                return linkableMappings;
            }
        }

        /// <summary>
        /// These enum lists are rebuilt on every read and list every declared value in declaration
        /// order.
        /// </summary>
        public List<DisciplineType> Disciplines => Enum.GetValues(typeof(DisciplineType)).Cast<DisciplineType>().ToList();

        public List<Phase> Phases => Enum.GetValues(typeof(Phase)).Cast<Phase>().ToList();

        public List<InformationType> Types => Enum.GetValues(typeof(InformationType)).Cast<InformationType>().ToList();

        public List<Suitability> Suitabilities => Enum.GetValues(typeof(Suitability)).Cast<Suitability>().ToList();

        public string Tags
        {
            get
            {
                // Without this guard, Aggregate would throw on an empty tag list.
                if (!Item.ItemTags.Any())
                {
                    return "";
                }
                // Tags are joined with ", ", so ["a", "b"] is shown as "a, b".
                return Item.ItemTags.Aggregate((current, next) => current + ", " + next);
            }
            set
            {
                // Splits only on commas and trims each part, so "a, b ,c" becomes ["a","b","c"];
                // an empty string becomes a single empty tag, and empty entries between commas are
                // kept.
                Item.ItemTags = value.Split(new[] { ',' }).Select(tag => tag.Trim()).ToList();
            }
        }

        /// <summary>
        /// The dialog's OK button depends on a non-empty name; the Name setter raises this property
        /// whenever the name changes.
        /// </summary>
        public bool OkEnabled => !string.IsNullOrEmpty(Name);

        public string Name
        {
            get => Item.Name;
            set
            {
                // An unchanged value returns early, so no notifications fire when the name stays
                // the same.
                if (Item.Name == value) return;
                Item.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OkEnabled));
            }
        }
    }
}
