/*
 * Holds the user's choices for publishing a project item: a name, a publish type with its
 * extension, and a destination folder of one folder role. The constructor picks the first project
 * folder with that role as the starting location. If there is none, CanPublish and the browse
 * command both report false. Browsing opens a project item browser limited to the same role and
 * stores the pick in Location, whose setter also announces LocationPath. DestinationFileName joins
 * the folder's local path with Name and the type's extension.
 */
namespace PwdiProjectPresentation.Browsers
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Xml.Serialization;
    using PwdiProject;
    using PwdiProjectPresentation.Converters;

    public class PublishVM : PropertyObservable
    {
        public PublishVM(Project project, FolderRole targetFolderRole)
        {
            _project = project;

            var allFolders = _project.GetAllFolders();
            // FirstOrDefault yields null when no folder has the role, and that null is what marks
            // the project as having no publish location two lines below.
            Location = allFolders.FirstOrDefault(f => f.FolderRole == targetFolderRole);

            BrowseLocationCmd = new RelayCommand(BrowseLocationCmdCanExecute, BrowseLocationCmdExecute);
            // Set once from the initial lookup; later changes to Location do not update it, and it
            // raises no change notification.
            ProjectHaveNoPublishLocations = Location == null;

            _targetFolderRole = targetFolderRole;
        }

        public bool FromDiskSelected { get; set; }

        public RelayCommand BrowseLocationCmd { get; set; }

        public bool ProjectHaveNoPublishLocations { get; set; }

        public bool CanPublish
        {
            get
            {
                return !ProjectHaveNoPublishLocations;
            }
        }

        public void BrowseLocationCmdExecute(object parameter)
        {
            using (var scopesLogger = new ScopesLogger())
            {
                var pisBrowser = new ProjectItemsBrowser()
                {
                    Title = LocalizedStrings.Select_Location,
                    BrowserVm = new BrowserVm()
                    {
                        Project = _project,
                        AllowedFolderRoles = new List<FolderRole>()
                        {
                            _targetFolderRole
                        },
                        CanOpenFromDisk = false
                    }
                };

                bool? dlgRes = pisBrowser.ShowDialog();
                // Only an explicit false cancels; a null dialog result falls through and assigns
                // the selection.
                if (dlgRes == false)
                {
                    return;
                }

                // The as cast gives null when the chosen item is not a ProjectFolder, which clears
                // Location.
                Location = pisBrowser.SelectedItem as ProjectFolder;
            }
        }

        public bool BrowseLocationCmdCanExecute(object parameter)
        {
            return !ProjectHaveNoPublishLocations;
        }

        public string Name
        {
            get
            {
                return _name;
            }

            set
            {
                _name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            }
        }

        public PublishTypeDescr SelectedType
        {
            get
            {
                return _selectedType;
            }

            set
            {
                _selectedType = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedType));
            }
        }

        public List<PublishTypeDescr> Types { get; set; }

        public ProjectFolder Location
        {
            get
            {
                return _location;
            }

            set
            {
                _location = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Location));
                // LocationPath is computed from Location, so it is announced together with it.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => LocationPath));
            }
        }

        /// <summary>
        /// Building the location string form all parents
        /// </summary>
        public string LocationPath
        {
            get
            {
                if (Location == null)
                {
                    return "";
                }

                // Steps are the folder's PresentationPath followed by the folder itself, joined
                // with backslashes; parents Proj and Docs with location Out give Proj\Docs\Out.
                // The list holds at least the location, so Aggregate without a seed always has a
                // first element.
                var pathSteps = Location.PresentationPath;
                pathSteps.Add(Location);

                return pathSteps.Select(f => f.Name).Aggregate((current, next) => current + "\\" + next);
            }
        }

        public string DestinationFileName
        {
            get
            {
                // Needs Location, Name and SelectedType to be set; the result is Name plus the
                // type's Ext, placed in the folder's local path.
                var projectLocationPath = Location.GetLocalPath(true);
                return System.IO.Path.Combine(projectLocationPath, Name + SelectedType.Ext);
            }
        }

        public string HintText
        {
            get
            {
                // Fills the localized message with the display name of the role no folder matched.
                var strLoc = FolderRoleToStringConverter.GetName(_targetFolderRole);
                return string.Format(LocalizedStrings.PublishVM_HintText_The_project_have_no_location_of___0___type, strLoc);
            }
        }

        private readonly Project _project;
        private readonly FolderRole _targetFolderRole;
        private string _name;
        private PublishTypeDescr _selectedType;
        private ProjectFolder _location;
    }
}
