/*
 * View model for choosing where and under what name and type to publish. The target location
 * starts as the first project folder with the requested role and can be changed through a browser
 * limited to that role. When no such folder exists, both browsing and publishing are turned off
 * and HintText names the missing role. DestinationFileName joins the folder's local path, the name
 * and the extension, so it needs Location, Name and SelectedType to be set.
 */
using PwdiProject;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace PwdiProjectPresentation.Browsers
{
   public class PublishVM : PropertyObservable
   {
      private readonly Project _project;
      private readonly FolderRole _targetFolderRole;
      private string _name;
      private PublishTypeDescr _selectedType;
      private ProjectFolder _location;

      public PublishVM(Project project, FolderRole targetFolderRole)
      {
         _project = project;
         // A null result here marks the project as having no publish location; that flag is set
         // once and is not updated when Location changes later.
         Location = _project.GetAllFolders().FirstOrDefault(f => f.FolderRole == targetFolderRole);
         BrowseLocationCmd = new RelayCommand(BrowseLocationCmdCanExecute, BrowseLocationCmdExecute);
         ProjectHaveNoPublishLocations = Location == null;
         _targetFolderRole = targetFolderRole;
      }

      public bool FromDiskSelected { get; set; }

      public RelayCommand BrowseLocationCmd { get; set; }

      public bool ProjectHaveNoPublishLocations { get; set; }
      public bool CanPublish => !ProjectHaveNoPublishLocations;
      public void BrowseLocationCmdExecute(object parameter)
      {
         using (var lg = new ScopesLogger())
         {
            var br = new ProjectItemsBrowser()
            {
               Title = LocalizedStrings.Select_Location,
               BrowserVm = new BrowserVm()
               {
                  Project = _project,
                  AllowedFolderRoles = new List<FolderRole> { _targetFolderRole },
                  CanOpenFromDisk = false,
               }
            };
            // Only an explicit false counts as a cancel.
            if (br.ShowDialog() == false)
               return;
            // If the chosen item is not a ProjectFolder, Location becomes null.
            Location = br.SelectedItem as ProjectFolder;
         }
      }
      public bool BrowseLocationCmdCanExecute(object parameter)
      {
         return !ProjectHaveNoPublishLocations;
      }

      public string Name
      {
         get { return _name; }
         set
         {
            _name = value;
            OnPropertyChanged(()=> Name);
         }
      }
      public PublishTypeDescr SelectedType
      {
         get { return _selectedType; }
         set
         {
            _selectedType = value;
            OnPropertyChanged(() => SelectedType);
         }
      }
      public List<PublishTypeDescr> Types { get; set; }
      public ProjectFolder Location
      {
         get { return _location; }
         set
         {
            _location = value;
            OnPropertyChanged(() => Location);
            OnPropertyChanged(() => LocationPath);
         }
      }
      public string LocationPath
      {
         get
         {
            if (Location == null)
               return "";
            var path = Location.PresentationPath;
            // The folder itself is appended after its ancestors, so the list is never empty; for
            // example, ancestors "Proj" and "Out" with Location "Pdf" give "Proj\Out\Pdf".
            path.Add(Location);
            return path.Select(f => f.Name).Aggregate((current, next) => current + "\\" + next);
         }
      }
      /// <summary>
      /// For example, Name "Plan" with Ext ".pdf" gives "&lt;local folder&gt;\Plan.pdf"; a null
      /// Location or SelectedType throws.
      /// </summary>
      public string DestinationFileName => Path.Combine(Location.GetLocalPath(true), Name + SelectedType.Ext);

      /// <summary>
      /// Fills the localized template with the display name of the target folder role.
      /// </summary>
      public string HintText => string.Format(LocalizedStrings.PublishVM_HintText_The_project_have_no_location_of___0___type, FolderRoleToStringConverter.GetName(_targetFolderRole));
   }
}
