// Stand-in for the instance model of the maker's Bentley.ECObjects library (not served): an instance of a class
// holds one value object per property.
using System;
using System.Collections.Generic;
using System.Collections;
using Bentley.Collections;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
{
    public interface IECPropertyValue
    {
        IECProperty Property { get; }
        bool IsNull { get; }
        object NativeValue { get; set; }
        string StringValue { get; set; }
        int IntValue { get; set; }
    }

    /// <summary>A value of an array property.</summary>
    public interface IECArrayValue : IECPropertyValue
    {
        int Count { get; }
        IECPropertyValue this[int index] { get; }
        IECPropertyValue GetPropertyValue(string accessor);
    }

    /// <summary>A value of a struct property.</summary>
    public interface IECStructValue : IECPropertyValue
    {
        IECPropertyValue this[string memberName] { get; }
    }

    public enum RelatedInstanceDirection { Forward, Backward, SourceToTarget = Forward, TargetToSource = Backward }

    /// <summary>The relationships of an instance to others.</summary>
    public interface IECRelationshipInstanceCollection : IEnumerable
    {
        IEnumerable GetRelatedInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass);
        IEnumerable GetRelationshipInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass);
    }

    public interface IECInstance
    {
        IECClass ClassDefinition { get; }
        string InstanceId { get; set; }
        IECPropertyValue this[string propertyName] { get; }
        IECPropertyValue GetPropertyValue(string propertyName);
        IECPropertyValue FindPropertyValue(string propertyName, bool includeNull, bool includeStructs, bool includeArrays);
        string GetAsString(string propertyName);
        IExtendedParameters ExtendedData { get; }
        IECRelationshipInstanceCollection GetRelationshipInstances();
    }

    public class ECInstance : IECInstance
    {
        private readonly Dictionary<string, IECPropertyValue> m_values = new Dictionary<string, IECPropertyValue>();

        public ECInstance(IECClass ecClass)
        {
            ClassDefinition = ecClass;
        }

        public IECClass ClassDefinition { get; }
        public string InstanceId { get; set; }

        /// <summary>The value of a property of the class; made on first use.</summary>
        public IECPropertyValue this[string propertyName]
        {
            get
            {
                IECPropertyValue value;
                if (!m_values.TryGetValue(propertyName, out value))
                {
                    IECProperty property = ClassDefinition[propertyName];
                    if (property == null)
                        return null;
                    value = ECValue.Create(property);
                    m_values[propertyName] = value;
                }
                return value;
            }
        }

        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();
        private readonly RelationshipInstances m_relationships = new RelationshipInstances();

        public IExtendedParameters ExtendedData => m_extendedData;
        public IECRelationshipInstanceCollection GetRelationshipInstances() => m_relationships;

        /// <summary>The value of a property of the class, made on first use where null values are asked for.</summary>
        public IECPropertyValue FindPropertyValue(string propertyName, bool includeNull, bool includeStructs, bool includeArrays)
        {
            IECPropertyValue value = includeNull ? this[propertyName] : GetPropertyValue(propertyName);
            return value != null && (includeNull || !value.IsNull) ? value : null;
        }

        public string GetAsString(string propertyName) => GetPropertyValue(propertyName)?.StringValue;

        /// <summary>Relates this instance to another through a relationship class.</summary>
        public void AddRelatedInstance(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECInstance related)
        {
            m_relationships.Add(relationshipClass, direction, related);
        }

        private class RelationshipInstances : IECRelationshipInstanceCollection
        {
            private readonly List<KeyValuePair<KeyValuePair<IECRelationshipClass, RelatedInstanceDirection>, IECInstance>> m_related =
                new List<KeyValuePair<KeyValuePair<IECRelationshipClass, RelatedInstanceDirection>, IECInstance>>();

            public void Add(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECInstance related)
            {
                m_related.Add(new KeyValuePair<KeyValuePair<IECRelationshipClass, RelatedInstanceDirection>, IECInstance>(
                    new KeyValuePair<IECRelationshipClass, RelatedInstanceDirection>(relationshipClass, direction), related));
            }

            public IEnumerable GetRelatedInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            {
                foreach (var entry in m_related)
                {
                    if ((relationshipClass == null || entry.Key.Key == relationshipClass) && entry.Key.Value == direction
                        && (relatedClass == null || entry.Value.ClassDefinition.Is(relatedClass)))
                        yield return entry.Value;
                }
            }

            public IEnumerable GetRelationshipInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            {
                return GetRelatedInstances(relationshipClass, direction, relatedClass);
            }

            public IEnumerator GetEnumerator()
            {
                foreach (var entry in m_related)
                    yield return entry.Value;
            }
        }

        /// <summary>The value of a property that is set, else null.</summary>
        public IECPropertyValue GetPropertyValue(string propertyName)
        {
            IECPropertyValue value;
            return m_values.TryGetValue(propertyName, out value) ? value : null;
        }
    }

    public class ECValue : IECPropertyValue
    {
        protected object m_value;

        public ECValue(IECProperty property)
        {
            Property = property;
        }

        internal static IECPropertyValue Create(IECProperty property)
        {
            if (property.Type == ECObjects.LongType)
                return new ECLongValue(property);
            return new ECValue(property);
        }

        public IECProperty Property { get; }
        public bool IsNull => m_value == null;

        public object NativeValue
        {
            get { return m_value; }
            set { m_value = value; }
        }

        public string StringValue
        {
            get { return m_value == null ? null : Convert.ToString(m_value, System.Globalization.CultureInfo.InvariantCulture); }
            set { m_value = value; }
        }

        public int IntValue
        {
            get { return Convert.ToInt32(m_value, System.Globalization.CultureInfo.InvariantCulture); }
            set { m_value = value; }
        }
    }

    public class ECLongValue : ECValue
    {
        public ECLongValue(IECProperty property) : base(property)
        {
        }

        public long LongValue
        {
            get { return Convert.ToInt64(m_value, System.Globalization.CultureInfo.InvariantCulture); }
            set { m_value = value; }
        }

        public bool TryGetLongValue(out long value)
        {
            value = 0;
            if (m_value == null)
                return false;
            value = LongValue;
            return true;
        }
    }
}
