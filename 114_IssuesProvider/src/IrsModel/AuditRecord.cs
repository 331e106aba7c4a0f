/*
 * Read-only views over an audit-record instance. AuditRecord reads who made the record, when, and
 * what action it was from the properties dictionary, returning null for missing or non-string
 * entries. It turns the "Values" entry into PropertyChangeWrapper objects. Each wrapper takes
 * Property, OldValue and NewValue from one change dictionary through BasicPropsWrapper.GetValue.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IssuesProvider.IrsModel
{
    public class PropertyChangeWrapper : BasicPropsWrapper
    {
        public PropertyChangeWrapper(string property, string oldValue, string newValue)
        {
            Property = property;
            OldValue = oldValue;
            NewValue = newValue;
        }

        /// <summary>
        /// Each of the three values is null when its key is missing or its value is not a string.
        /// </summary>
        public PropertyChangeWrapper(Dictionary<string, object> propertyChangeDetails)
        {
            Property = GetValue(propertyChangeDetails, "Property");
            OldValue = GetValue(propertyChangeDetails, "OldValue");
            NewValue = GetValue(propertyChangeDetails, "NewValue");
        }

        public string Property { get; private set; }

        public string OldValue { get; private set; }

        public string NewValue { get; private set; }
    }
    public class AuditRecord : BaseInstanceAdapter
    {
        public AuditRecord(Instance instance)
        {
            _instance = instance;
        }

        public string RecordBy
        {
            get
            {
                object oTemp;
                _instance.properties.TryGetValue("RecordBy", out oTemp);
                return oTemp as string;
            }
        }

        public string RecordById
        {
            get
            {
                object oTemp;
                _instance.properties.TryGetValue("RecordById", out oTemp);
                return oTemp as string;
            }
        }

        /// <summary>
        /// DateTime.MinValue stands for a missing or non-string entry; a string that DateTime.Parse
        /// cannot read throws FormatException, and parsing follows the current culture.
        /// </summary>
        public DateTime RecordDate
        {
            get
            {
                object oTemp;
                _instance.properties.TryGetValue("RecordDate", out oTemp);
                string sTemp = oTemp as string;
                if (null != sTemp)
                    return DateTime.Parse(sTemp);
                return DateTime.MinValue;
            }
        }

        public string Action
        {
            get
            {
                object oTemp;
                _instance.properties.TryGetValue("Action", out oTemp);
                return oTemp as string;
            }
        }
        /// <summary>
        /// Returns an empty list, never null, when "Values" is absent or not enumerable, and builds
        /// a new list on every read. Every element must be a Dictionary&lt;string, object&gt;, or
        /// the Cast throws InvalidCastException when ToList runs.
        /// </summary>
        public List<PropertyChangeWrapper> Changes
        {
            get
            {
                object oValues;
                if (_instance.properties.TryGetValue("Values", out oValues))
                {
                    var changes = oValues as System.Collections.IEnumerable;
                    if (null == changes)
                        return new List<PropertyChangeWrapper>();
                    return (from iChange in changes.Cast<Dictionary<string, object>>() select new PropertyChangeWrapper(iChange)).ToList();
                }
                return new List<PropertyChangeWrapper>();
            }
        }
    }
}
