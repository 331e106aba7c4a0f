using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Expressions;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Mappings;

namespace ProjectPlugin.ProjectEditors
{
    public class MappingItem : PropertyObservable
    {
        private IAttribute _targeAttribute;

        /// <summary>
        /// Either attribute
        /// </summary>
        public string SourceName { get; set; }

        /// <summary>
        /// Type of source attribute
        /// </summary>
        public string SourceType { get; set; }

        /// <summary>
        /// DisplayName of source attribute, use it first
        /// </summary>
        public string SourceDisplayName { get; set; }

        /// <summary>
        /// This property should be used in UI of mapping window
        /// </summary>
        public string SourceNameForUI
        {
            get { return string.IsNullOrEmpty(SourceDisplayName) ? SourceName : SourceDisplayName; }
        }

        #region Target key
        public string TargetType { get; set; }

        /// <summary>
        /// This attribute single choosed to map
        /// </summary>
        public IAttribute Target
        {
            get { return _targeAttribute; }
            set
            {
                if (_targeAttribute == value) return;//ignore the same value

                var attrWillbeAvailable = _targeAttribute; //save a reference

                if (value != NullAttribute.Instance)
                {
                    _targeAttribute = value;
                    AvailableAttributes.Remove(value);
                    TargetType = _targeAttribute != null ? _targeAttribute.AttributeType : null;
                }
                else
                {
                    _targeAttribute = null;
                    TargetType = null;
                }

                //Should put the previous target attribute back to avalible list.
                if (attrWillbeAvailable != null)
                {
                    var attrBefore = AvailableAttributes.FirstOrDefault(attr =>
                        attr.Name != null && string.Compare(attr.Name, attrWillbeAvailable.Name) > 0);
                    if (attrBefore != null) AvailableAttributes.Insert(AvailableAttributes.IndexOf(attrBefore), attrWillbeAvailable);
                    else AvailableAttributes.Add(attrWillbeAvailable);
                }

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TargetType));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Target));
            }
        }

        public void ResetMapping()
        {
            Target = null;
        }
        #endregion

        /// <summary>
        /// This list all avaliable attributes can be mapped.
        /// </summary>
        public ObservableCollection<IAttribute> AvailableAttributes { get; set; }
    }

    public class NullAttribute : IAttribute
    {
        public string AttributeType { get; set; }
        public string Name { get; set; }
        public System.Type Type { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }

        public static readonly NullAttribute Instance = new NullAttribute();
    }

    public class ReadOnlyAttribute : IAttribute
    {
        public string AttributeType { get; set; }

        public string Name { get; set; }

        public System.Type Type { get; set; }

        public string Value { get; set; }

        public string DisplayName { get; set; }
    }
}
