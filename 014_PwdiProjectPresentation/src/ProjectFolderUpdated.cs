/*
 * Wraps a change to one project folder: construction reloads the project and finds the folder by
 * id, and disposal, when NeedUpdate is set and the folder is populated from bound content, locks
 * the project, finds the folder again, repopulates it from its mapped source, raises
 * FolderUpdated, ends the update and refreshes the browser view model. A failure at any step is
 * reported through Ump.Provider and stops the remaining steps.
 */
using System;
using System.Linq;
using PwdiProject;

using Ump = PwdiProjectPresentation.Messages.Ump;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Utils;
using SolriLia;

namespace PwdiProjectPresentation
{
	public class ProjectFolderUpdated : IDisposable
	{
		public delegate ProjectBrowserViewModel GetProjectBrowserViewModel();

		public ProjectFolderUpdated(ProjectDocument proj, ProjectFolder folder)
		{
			_proj = proj;
			if (_proj.Reload(true) != System.Net.HttpStatusCode.OK)
			{
				Ump.Provider.WriteError(LocalizedStrings.ProjectFolderUpdated_Project_cannot_be_updated, true);
				return;
			}

			// Looks the folder up by id in the reloaded project so later code works on the
			// project's own instance, not the caller's; Folder stays null if the reload failed.
			_folder = _proj.Project.GetAllFolders().FirstOrDefault(f => f.Id == folder.Id);
			if (_folder == null)
			{
				Ump.Provider.WriteError(LocalizedStrings.ProjectFolderUpdated_The_destination_folder_is_removed, true);
			}
		}

		public event EventHandler<ProjectFolder> FolderUpdated;

		public ProjectFolder Folder
		{
			get
			{
				return _folder;
			}
		}

		public GetProjectBrowserViewModel viewModelGetter { get; set; }

		public bool NeedUpdate
		{
			get;
			set;
		}

		public void Dispose()
		{
			if (null != _folder && _folder.PopulateWithBoundContent && NeedUpdate)
			{
				if (_proj.BeginUpdate() != System.Net.HttpStatusCode.OK)
				{
					Ump.Provider.WriteError(LocalizedStrings.ProjectFolderUpdated_Dispose_Cannot_lock_project_to_update_content, true);
					return;
				}

				// Found again after locking because the folder may have been removed since
				// construction; in that case EndUpdate is still called before returning.
				_folder = _proj.Project.GetAllFolders().FirstOrDefault(f => f.Id == _folder.Id);
				if (_folder == null)
				{
					Ump.Provider.WriteError(LocalizedStrings.ProjectFolderUpdated_Dispose_The_destination_folder_is_removed, true);
					_proj.EndUpdate(false, true);
					return;
				}

				if (_folder.IsPwMapped)
				{
					_proj.Project.PopulateDmsItems(_folder);
				}
				else if (_folder.IsProjectShareMapped)
				{
					_proj.Project.PopulateProjectShareItems(_folder);
				}
				else
				{
					_proj.Project.PopulateLocalItems(_folder);
				}

				if (FolderUpdated != null)
				{
					FolderUpdated(this, _folder);
				}

				_proj.EndUpdate(NeedUpdate, true);

				if (viewModelGetter != null)
				{
					var vm = viewModelGetter();
					if (vm != null)
					{
						vm.Update(_folder);
					}
				}
			}
		}

		private readonly ProjectDocument _proj;
		private ProjectFolder _folder;
	}
}
