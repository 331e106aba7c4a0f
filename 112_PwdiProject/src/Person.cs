/*
 * Holds a person's ProjectWiseUser name and four sets of enum values: roles, phases, folder roles
 * and discipline types. It writes them to XML attributes and reads them back. Each set is a
 * dictionary that maps a value to itself, so it holds each value once. ToXmlElement writes each
 * non-empty set as a comma-separated list of integer values, and FromXmlElement parses that list
 * back through ReadEnumValuesToDictionary. In both directions the base class data is handled
 * first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel;
using System.Windows.Markup;
using System.ComponentModel.Design;

namespace PwdiProject
{
    public class Person : NamedObjectSerialisable
    {
        /// <summary>
        /// Each of these four dictionaries maps a value to itself and serves as a set: adding a
        /// value twice throws, and serialisation reads only the Values.
        /// </summary>
        [Browsable(false)]
        public Dictionary<Role, Role> _roles;
        [Browsable(false)]
        public Dictionary<Phase, Phase> _phasesOfInterest;
        [Browsable(false)]
        public Dictionary<FolderRole, FolderRole> _folderRolesOfInterest;
        [Browsable(false)]
        public Dictionary<DisciplineType, DisciplineType> _disciplinesOfInterest;

        public Person()
        {
            _roles = new Dictionary<Role, Role>();
            _phasesOfInterest = new Dictionary<Phase, Phase>();
            _folderRolesOfInterest = new Dictionary<FolderRole, FolderRole>();
            _disciplinesOfInterest = new Dictionary<DisciplineType, DisciplineType>();
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "ProjectWiseuser")]
        public string ProjectWiseUser { get; set; }

        #region UI Data
        [Display(ResourceType = typeof(LocalizedString), Name="Roles")]
        public List<Role> Roles
        {
            // Builds a new list on every call, so changes made to the returned list do not reach
            // _roles.
            get
            {
                return _roles.Values.ToList();
            }
        }

        #endregion

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            // Aggregate without a seed throws on an empty sequence, so a set is written only when
            // it has entries and an empty set produces no attribute. A set holding values 2 and 5
            // becomes the attribute "2,5".
            if (_roles.Any())
            {
                element.SetAttribute("Roles", _roles.Values.Select((v) => { return ((int)v).ToString(); }).Aggregate((string current, string next) => current + "," + next));
            }
            if (_phasesOfInterest.Any())
            {
                element.SetAttribute("Phases", _phasesOfInterest.Values.Select((v) => { return ((int)v).ToString(); }).Aggregate((string current, string next) => current + "," + next));
            }
            if (_folderRolesOfInterest.Any())
            {
                element.SetAttribute("FolderRoles", _folderRolesOfInterest.Values.Select((v) => { return ((int)v).ToString(); }).Aggregate((string current, string next) => current + "," + next));
            }
            if (_disciplinesOfInterest.Any())
            {
                element.SetAttribute("DisciplineTypes", _disciplinesOfInterest.Values.Select((v) => { return ((int)v).ToString(); }).Aggregate((string current, string next) => current + "," + next));
            }
            element.SetAttribute("PWUser", ProjectWiseUser);
        }

        /// <summary>
        /// Splits the string on commas, parses each piece with int.Parse and casts it to T. A piece
        /// that is not an integer, such as the empty piece in "1,,2", makes int.Parse throw. A
        /// repeated value such as "3,3" makes Add throw.
        /// </summary>
        static Dictionary<T,T> ReadEnumValuesToDictionary<T>(string str)
        {
            var d = new Dictionary<T, T>();

            foreach (var v in str.Split(',').Select((s) => { return int.Parse(s); }).Cast<T>())
            {
                d.Add(v, v);
            }

            return d;
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            // A missing attribute leaves the set as it was, which after construction is empty, so
            // an absent set and an empty set read back the same way.
            if (element.Attributes["Roles"] != null)
            {
                _roles = ReadEnumValuesToDictionary<Role>(element.Attributes["Roles"].Value);
            }
            if (element.Attributes["Phases"] != null)
            {
                _phasesOfInterest = ReadEnumValuesToDictionary<Phase>(element.Attributes["Phases"].Value);
            }
            if (element.Attributes["FolderRoles"] != null)
            {
                _folderRolesOfInterest = ReadEnumValuesToDictionary<FolderRole>(element.Attributes["FolderRoles"].Value);
            }
            if (element.Attributes["DisciplineTypes"] != null)
            {
                _disciplinesOfInterest = ReadEnumValuesToDictionary<DisciplineType>(element.Attributes["DisciplineTypes"].Value);
            }
            // When PWUser is absent, ProjectWiseUser keeps its current value instead of being
            // cleared.
            var pwUser = element.Attributes["PWUser"];
            if (pwUser != null)
            {
                ProjectWiseUser = pwUser.Value;
            }
        }
    }
}
