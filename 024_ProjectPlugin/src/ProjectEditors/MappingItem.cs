/*
 * Represents one row of an attribute mapping: a fixed source attribute paired with a target chosen
 * from a pool of available attributes. The `Target` setter keeps that pool in step. Choosing a
 * target removes it from the pool, and the target it replaces goes back in ordinal name order.
 * Rows can be given the same pool instance, so a target taken by one row disappears from the
 * choices of every row. `NullAttribute.Instance` stands for "no target", and `ReadOnlyAttribute`
 * is a plain attribute record.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Mappings;


namespace ProjectPlugin.ProjectEditors
{
    public class MappingItem : PropertyObservable
    {
        /// <summary>
        /// Backing field for `Target`; holds null rather than `NullAttribute.Instance` when no
        /// target is chosen.
        /// </summary>
        private IAttribute _targeAttribute;
        public string SourceName { get; set; }
        public string SourceType { get; set; }
        public string SourceDisplayName { get; set; }
        /// <summary>
        /// Falls back to the raw name when no display name exists, so an empty string also falls
        /// back.
        /// </summary>
        public string SourceNameForUI => string.IsNullOrEmpty(SourceDisplayName) ? SourceName : SourceDisplayName;

        #region AccesDenied m

        public string TargetType { get; set; }

        /// <summary>
        /// In an object initializer, `AvailableAttributes` must be assigned before any non-null
        /// `Target`, because the setter uses the pool; assigning null to an empty row returns early
        /// and does not touch the pool.
        /// </summary>
        public IAttribute Target
        {
            get { return _targeAttribute; }
            set
            {
                // The interface `==` compares references, so re-assigning the current target does
                // nothing and raises no change events.
                if (_targeAttribute == value) return;

                // Keeps the previous target so it can be returned to the pool after the new one is
                // taken out.
                var attrWillbeAvailable = _targeAttribute;
                // The sentinel is never stored: choosing it clears the target and type, and it
                // stays in the pool as the "none" choice.
                if (value != NullAttribute.Instance)
                {
                    _targeAttribute = value;
                    AvailableAttributes.Remove(value);
                    TargetType = _targeAttribute?.AttributeType;
                }
                else
                {
                    _targeAttribute = null;
                    TargetType = null;
                }
                //restore attribute if needed
                if (attrWillbeAvailable != null)
                {
                    // Inserts before the first entry whose name sorts ordinally after the returned
                    // one, skipping entries with a null name such as the sentinel. Example: with
                    // the pool [sentinel, "A", "C"] and "B" returned, "C" matches and "B" goes in
                    // at index 2.
                    var insertBefore =
                        AvailableAttributes.FirstOrDefault(attr =>
                            attr.Name != null && string.Compare(attr.Name, attrWillbeAvailable.Name, StringComparison.Ordinal) > 0);
                    if (insertBefore != null)
                    {
                        var index = AvailableAttributes.IndexOf(insertBefore);
                        AvailableAttributes.Insert(index, attrWillbeAvailable);
                    }
                    else
                    {
                        AvailableAttributes.Add(attrWillbeAvailable);
                    }
                }
                // Raises both notifications in every path that changes the target, including
                // clearing it.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TargetType));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Target));
            }
        }
        public void ResetMapping()
        {
            // Assigning null releases the current target back into the shared pool.
            Target = null;
        }

        #endregion
        public ObservableCollection<IAttribute> AvailableAttributes { get; set; }
    }

    /// <summary>
    /// Sentinel attribute with every property unset; it sits at the head of the target pool as the
    /// "no target" option, and the setter above treats it as clearing.
    /// </summary>
    public class NullAttribute : IAttribute
    {
        public string AttributeType { get; set; }
        public string Name { get; set; }
        public System.Type Type { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }

        public static readonly NullAttribute Instance = new NullAttribute();
    }

    /// <summary>
    /// Attribute record used to show saved target names when no live target source can be found.
    /// </summary>
    public class ReadOnlyAttribute : IAttribute
    {
        public string AttributeType { get; set; }
        public string Name { get; set; }
        public System.Type Type { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }
    }
}
