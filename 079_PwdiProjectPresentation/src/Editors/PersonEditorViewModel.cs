/*
 * Edits a Person for a dialog. Setting User builds four selection collections by filtering the
 * full enum lists to the values held in the person's role, phase, discipline and folder-role
 * dictionaries. UpdateDataFromModelToObject writes those selections back as new dictionaries. Name
 * and ProjectWiseUser write to the person at once, so only the selections wait for that call. The
 * option lists and the user-name list are each built on first read and then reused for the life of
 * the instance.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
	/// <summary>
	/// Pairs an enum value with its display text, which is computed once in the constructor.
	/// </summary>
	public class EnumVm<T>
	{
		T _enumVal;

		public EnumVm(T enumVal)
		{
			_enumVal = enumVal;
			ValueToDisplay = Converters.ConverterHelper.GetEnumDisplayValue(_enumVal);
		}

		public T Value => _enumVal;
		public string ValueToDisplay { get; private set; }
	}

	public class PersonEditorViewModel : PropertyObservable
	{
		public const string SelectedValuesDelimiter = ", ";
		private Person _user;
		private List<string> _pwUsers;
		private List<EnumVm<PwdiProject.Role>> _roles;
		private List<EnumVm<Phase>> _phases;
		private List<EnumVm<DisciplineType>> _disciplines;
		private List<EnumVm<FolderRole>> _folderRoles;

		public Person User
		{
			get { return _user; }
			set
			{
				_user = value;
				// Membership is tested against each dictionary's Values. The matches keep the
				// order of the option list, not the person's order.
				SelectedRoles = new ObservableCollection<EnumVm<PwdiProject.Role>>(Roles.Where(r => _user._roles.Values.Contains(r.Value)));
				SelectedPhases = new ObservableCollection<EnumVm<Phase>>(Phases.Where(r => _user._phasesOfInterest.Values.Contains(r.Value)));
				SelectedDisciplines = new ObservableCollection<EnumVm<DisciplineType>>(Disciplines.Where(r => _user._disciplinesOfInterest.Values.Contains(r.Value)));
				SelectedFolderRoles = new ObservableCollection<EnumVm<FolderRole>>(FolderRoles.Where(r => _user._folderRolesOfInterest.Values.Contains(r.Value)));
			}
		}

		public Project Project { get; set; }

		static Dictionary<T, T> CollectionToDictionary<T>(ObservableCollection<EnumVm<T>> collection)
		{
			// Each value becomes both key and value. Dictionary.Add throws if a selection holds
			// the same value twice.
			var dict = new Dictionary<T, T>();
			foreach (var r in collection)
				dict.Add(r.Value, r.Value);
			return dict;
		}

		public void UpdateDataFromModelToObject()
		{
			User._roles = CollectionToDictionary(SelectedRoles);
			User._phasesOfInterest = CollectionToDictionary(SelectedPhases);
			User._disciplinesOfInterest = CollectionToDictionary(SelectedDisciplines);
			User._folderRolesOfInterest = CollectionToDictionary(SelectedFolderRoles);
		}

		public List<string> ProjectWiseUsers
		{
			get
			{
				if (_pwUsers == null)
				{
					// Starts with a null entry, then appends the active connection's users. The
					// list is filled on first read only, so later changes to the connection are
					// not seen.
					_pwUsers = new List<string> {null};

					_pwUsers.AddRange(PwdiProjectPresentationDms.Dms.Provider.ActiveConnection.Users);
				}
				return _pwUsers;
			}
		}

		public string Name
		{
			get { return User.Name; }
			set
			{
				User.Name = value;
				OnPropertyChanged(PropertySupport.ExtractPropertyName(()=>Name));
			}
		}

		public string ProjectWiseUser
		{
			get { return User.ProjectWiseUser; }
			set
			{
				User.ProjectWiseUser = value;
				// Name follows the chosen user only while it is empty or equals one of the user
				// names. For example, Name "userA" becomes "userB" when userB is picked, but a
				// typed name that is not in the list is kept.
				if (string.IsNullOrEmpty(Name) || ProjectWiseUsers.Contains(Name))
				{
					Name = value;
				}

			}
		}
		public ObservableCollection<EnumVm<PwdiProject.Role>> SelectedRoles { get; set; }
		public ObservableCollection<EnumVm<Phase>> SelectedPhases { get; set; }
		public ObservableCollection<EnumVm<DisciplineType>> SelectedDisciplines { get; set; }
		public ObservableCollection<EnumVm<FolderRole>> SelectedFolderRoles { get; set; }
		public List<EnumVm<FolderRole>> FolderRoles
		{
			get
			{
				if (_folderRoles == null)
				{
					// Distinct drops enum members that share an underlying value, which
					// Enum.GetValues would otherwise list twice.
					_folderRoles = Enum.GetValues(typeof (FolderRole)).Cast<FolderRole>().Distinct().Select(r => new EnumVm<FolderRole>(r)).ToList();
				}
				return _folderRoles;
			}
		}

		public List<EnumVm<DisciplineType>> Disciplines
		{
			get
			{
				if (_disciplines == null)
				{
					_disciplines = Enum.GetValues(typeof(DisciplineType)).Cast<DisciplineType>().Distinct().Select(r => new EnumVm<DisciplineType>(r)).ToList();
				}
				return _disciplines;
			}
		}

		public List<EnumVm<Phase>> Phases
		{
			get
			{
				if (_phases == null)
				{
					_phases = Enum.GetValues(typeof (Phase)).Cast<Phase>().Distinct().Select(r => new EnumVm<Phase>(r)).ToList();
				}
				return _phases;
			}
		}

		public List<EnumVm<PwdiProject.Role>> Roles
		{
			get
			{
				if (_roles == null)
				{
					_roles = Enum.GetValues(typeof(PwdiProject.Role)).Cast<PwdiProject.Role>().Distinct().Select(r => new EnumVm<PwdiProject.Role>(r)).ToList();
				}
				return _roles;
			}
		}
	}
}
