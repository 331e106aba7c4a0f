/*
 * Edit model for one person: each enum option is wrapped with cached display text, and the
 * person's role, phase, discipline and folder-role dictionaries are mirrored as collections of
 * selected options. Assigning User rebuilds those selections from the person.
 * UpdateDataFromModelToObject writes them back as new dictionaries. Name and ProjectWiseUser
 * instead write through to the person at once.
 */
using PwdiProject;
using PwdiProjectPresentation.Converters;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace PwdiProjectPresentation.Editors
    {
    /// <summary>
    /// Pairs an enum value with its display text, computed once at construction rather than on each
    /// binding read.
    /// </summary>
    public class EnumVm<T>
        {
        T _enumVal;
        public EnumVm(T enumVal)
            {
            _enumVal = enumVal;
            ValueToDisplay = _enumVal.GetEnumDisplayValue();
            }

        public T Value => _enumVal;

        public string ValueToDisplay { get; private set; }
        }

    public class PersonEditorViewModel : PropertyObservable
        {
        public const string SelectedValuesDelimiter = ", ";
        Person _user;

        public Person User
            {
            get => _user;
            set
                {
                _user = value;

                // Selections are filtered from the cached option lists, so they hold the same
                // EnumVm instances the lists show. A null User throws here, and no change
                // notification is raised for the new collections.
                SelectedRoles = new ObservableCollection<EnumVm<Role>>(Roles.Where(r => _user._roles.Values.Contains(r.Value)));
                SelectedPhases = new ObservableCollection<EnumVm<Phase>>(Phases.Where(r => _user._phasesOfInterest.Values.Contains(r.Value)));
                SelectedDisciplines = new ObservableCollection<EnumVm<DisciplineType>>(Disciplines.Where(r => _user._disciplinesOfInterest.Values.Contains(r.Value)));
                SelectedFolderRoles = new ObservableCollection<EnumVm<FolderRole>>(FolderRoles.Where(r => _user._folderRolesOfInterest.Values.Contains(r.Value)));
                }

            }

        public Project Project { get; set; }

        /// <summary>
        /// Builds a dictionary keyed and valued by each selected enum value; a value selected twice
        /// makes Add throw ArgumentException.
        /// </summary>
        private static Dictionary<T, T> CollectionToDictionary<T>(ObservableCollection<EnumVm<T>> collection)
        {
            Dictionary<T, T> ret = new Dictionary<T, T>();
            foreach (var valToDisplay in collection)
                {
                ret.Add(valToDisplay.Value, valToDisplay.Value);
                }
            return ret;
        }

        public void UpdateDataFromModelToObject()
            {
            // Replaces the person's dictionaries rather than editing them, so the person ends with
            // exactly the current selections.
            User._roles = CollectionToDictionary(SelectedRoles);
            User._phasesOfInterest = CollectionToDictionary(SelectedPhases);
            User._disciplinesOfInterest = CollectionToDictionary(SelectedDisciplines);
            User._folderRolesOfInterest = CollectionToDictionary(SelectedFolderRoles);
            }

        private List<string> _pwUsers;

        public List<string> ProjectWiseUsers
            {
            get
                {
                if (_pwUsers == null)
                    {
                    _pwUsers = new List<string>();
                    // The leading null entry gives a choice with no user. The list is read from
                    // the active connection once per view model and is not refreshed afterwards.
                    _pwUsers.Add(null);
                    _pwUsers.AddRange(PwdiProjectPresentationDms.Dms.Provider.ActiveConnection.Users);
                    }
                return _pwUsers;
                }
            }

        /// <summary>
        /// Hides an inherited Name and raises the change notification, so bound fields refresh when
        /// ProjectWiseUser copies a value into it.
        /// </summary>
        public new string Name
            {
            get => User.Name;
            set
                {
                User.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
                }
            }
        public string ProjectWiseUser
            {
            get => User.ProjectWiseUser;
            set
                {
                User.ProjectWiseUser = value;
                // Name follows the chosen user while it is empty or still equals some user name.
                // From empty, picking userA sets Name to userA, and picking userB then replaces
                // it; a typed name such as Site lead stays.
                if (String.IsNullOrEmpty(Name) || ProjectWiseUsers.Contains(Name))
                    {
                    Name = value;
                    }
                }
            }

        public ObservableCollection<EnumVm<Role>> SelectedRoles { get; set; }

        public ObservableCollection<EnumVm<Phase>> SelectedPhases { get; set; }

        public ObservableCollection<EnumVm<DisciplineType>> SelectedDisciplines { get; set; }

        public ObservableCollection<EnumVm<FolderRole>> SelectedFolderRoles { get; set; }

        List<EnumVm<FolderRole>> _folderRoles;
        public List<EnumVm<FolderRole>> FolderRoles
            {
            get
                {
                if (_folderRoles == null)
                    {
                    // Options are built once in Enum.GetValues order and cached, keeping instance
                    // identity stable for the selection filters run when User is assigned.
                    _folderRoles = Enum.GetValues(typeof(FolderRole)).Cast<FolderRole>().Select(r => new EnumVm<FolderRole>(r)).ToList();
                    }
                return _folderRoles;
                }
            }


        List<EnumVm<DisciplineType>> _disciplines;
        public List<EnumVm<DisciplineType>> Disciplines
            {
            get
                {
                if (_disciplines == null)
                    {
                    _disciplines = Enum.GetValues(typeof(DisciplineType)).Cast<DisciplineType>().Select(r => new EnumVm<DisciplineType>(r)).ToList();
                    }
                return _disciplines;
                }
            }



        List<EnumVm<Phase>> _phases;
        public List<EnumVm<Phase>> Phases
            {
            get
                {
                if (_phases == null)
                    {
                    _phases = Enum.GetValues(typeof(Phase)).Cast<Phase>().Select(r => new EnumVm<Phase>(r)).ToList();
                    }
                return _phases;
                }
            }

        List<EnumVm<Role>> _roles;
        public List<EnumVm<Role>> Roles
            {
            get
                {
                if (_roles == null)
                    {
                    _roles = Enum.GetValues(typeof(Role)).Cast<Role>().Select(r => new EnumVm<Role>(r)).ToList();
                    }
                return _roles;
                }
            }
        }
    }
