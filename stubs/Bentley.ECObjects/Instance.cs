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
        /// <summary>The name by which the instance's indexer finds this value.</summary>
        string AccessString { get; }
        bool IsArray { get; }
        void SetToNull();
        bool IsNull { get; }
        object NativeValue { get; set; }
        string StringValue { get; set; }
        int IntValue { get; set; }
    }

    /// <summary>A value of an array property.</summary>
    public interface IECArrayValue : IECPropertyValue, IEnumerable<IECPropertyValue>
    {
        int Count { get; }
        IECPropertyValue this[int index] { get; }
        /// <summary>A member or a member's member by access string: "[index]" or "[index].Member".</summary>
        IECPropertyValue this[string accessString] { get; }
        IECPropertyValue GetPropertyValue(string accessor);
        /// <summary>Appends a member and returns it.</summary>
        IECPropertyValue Add();
    }

    /// <summary>The value of an array property: its members in order.</summary>
    public class ECArrayValue : ECValue, IECArrayValue
    {
        private readonly List<IECPropertyValue> m_members = new List<IECPropertyValue>();

        public ECArrayValue(IECProperty property) : base(property)
        {
        }

        public override bool IsArray => true;
        public int Count => m_members.Count;
        /// <summary>The member at the index (made, with those before it, where it is missing).</summary>
        public IECPropertyValue this[int index] => Element("[" + index.ToString(System.Globalization.CultureInfo.InvariantCulture) + "]", null);

        public IECPropertyValue this[string accessString]
        {
            get
            {
                int dot = accessString.IndexOf('.', accessString.IndexOf(']') + 1);
                return Element(dot < 0 ? accessString : accessString.Substring(0, dot), dot < 0 ? null : accessString.Substring(dot + 1));
            }
        }

        public IECPropertyValue GetPropertyValue(string accessor) => this[accessor];

        /// <summary>The member "[index]" (made, with those before it, where it is missing), or a member's member by the rest of the path.</summary>
        internal IECPropertyValue Element(string indexPart, string rest)
        {
            int index = int.Parse(indexPart.Trim('[', ']'), System.Globalization.CultureInfo.InvariantCulture);
            while (m_members.Count <= index)
                Add();
            if (rest == null)
                return m_members[index];
            ECStructValue member = m_members[index] as ECStructValue;
            if (member == null)
                m_members[index] = member = new ECStructValue(Property);
            return AccessStrings.Resolve(member, rest);
        }

        /// <summary>Appends a struct member and returns it.</summary>
        public ECStructValue AddStruct()
        {
            ECStructValue member = new ECStructValue(Property);
            m_members.Add(member);
            m_value = m_members;
            return member;
        }

        /// <summary>Appends a member (a struct where the array's property holds structs) and returns it.</summary>
        public IECPropertyValue Add()
        {
            ECValue member = Property is ECArrayProperty && null == Property.Type ? new ECStructValue(Property) : new ECValue(Property);
            m_members.Add(member);
            m_value = m_members;
            return member;
        }

        public IEnumerator<IECPropertyValue> GetEnumerator() => m_members.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A value of a struct property: named members, reached by access strings such as "A[0].B".</summary>
    public interface IECStructValue : IECPropertyValue
    {
        IECPropertyValue this[string accessString] { get; }
        string GetAsString(string accessString);
    }

    /// <summary>A struct value: its members made on first use.</summary>
    public class ECStructValue : ECValue, IECStructValue
    {
        private readonly Dictionary<string, IECPropertyValue> m_members = new Dictionary<string, IECPropertyValue>();

        public ECStructValue(IECProperty property) : base(property)
        {
            m_value = m_members;
        }

        /// <summary>The member an access string names ("Name", "Name[2]", "Name[2].Member"), made where it is missing.</summary>
        public IECPropertyValue this[string accessString] => AccessStrings.Resolve(this, accessString);

        public string GetAsString(string accessString) => this[accessString]?.StringValue;

        internal IECPropertyValue Member(string name, bool isArray)
        {
            IECPropertyValue member;
            if (!m_members.TryGetValue(name, out member))
            {
                member = isArray ? new ECArrayValue(null) : (IECPropertyValue)new ECValue(null);
                m_members[name] = member;
            }
            return member;
        }

        internal void SetMember(string name, IECPropertyValue value) => m_members[name] = value;
    }

    /// <summary>Follows access strings through struct and array values.</summary>
    internal static class AccessStrings
    {
        /// <summary>Resolves "segment(.segment)*" below a struct, each segment "Name" or "Name[index]".</summary>
        public static IECPropertyValue Resolve(ECStructValue owner, string accessString)
        {
            int dot = accessString.IndexOf('.');
            string segment = dot < 0 ? accessString : accessString.Substring(0, dot);
            string rest = dot < 0 ? null : accessString.Substring(dot + 1);
            int open = segment.IndexOf('[');
            if (open < 0)
            {
                IECPropertyValue member = owner.Member(segment, false);
                if (rest == null)
                    return member;
                ECStructValue nested = member as ECStructValue;
                if (nested == null)
                    owner.SetMember(segment, nested = new ECStructValue(member.Property));
                return Resolve(nested, rest);
            }
            ECArrayValue array = owner.Member(segment.Substring(0, open), true) as ECArrayValue;
            return array == null ? null : array.Element(segment.Substring(open), rest);
        }
    }

    public enum RelatedInstanceDirection { Forward, Backward, SourceToTarget = Forward, TargetToSource = Backward, Reverse = Backward }

    /// <summary>The relationships of an instance to others.</summary>
    public interface IECRelationshipInstanceCollection : ICollection<IECRelationshipInstance>
    {
        IEnumerable<IECInstance> GetRelatedInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass);
        IEnumerable<IECRelationshipInstance> GetRelationshipInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass);
        /// <summary>Relates the owner to another instance (forward: the owner is the source).</summary>
        void Add(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECInstance related, string relationshipInstanceId);
    }

    /// <summary>An instance of a relationship class: its source and target.</summary>
    public interface IECRelationshipInstance : IECInstance
    {
        IECInstance Source { get; set; }
        IECInstance Target { get; set; }
    }

    public class ECRelationshipInstance : ECInstance, IECRelationshipInstance, ICloneable
    {
        public ECRelationshipInstance(IECRelationshipClass relationshipClass) : base(relationshipClass)
        {
        }

        public IECInstance Source { get; set; }
        public IECInstance Target { get; set; }
        public object Clone() => MemberwiseClone();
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
        IExtendedParameters ExtendedDataValueSetter { get; }
        void SetAsString(string propertyName, string value);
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
                int path = propertyName.IndexOfAny(new[] { '.', '[' });
                if (path > 0)
                {
                    IECPropertyValue top = this[propertyName.Substring(0, path)];
                    if (propertyName[path] == '[')
                    {
                        int dot = propertyName.IndexOf('.', path);
                        return (top as ECArrayValue)?.Element(dot < 0 ? propertyName.Substring(path) : propertyName.Substring(path, dot - path), dot < 0 ? null : propertyName.Substring(dot + 1));
                    }
                    ECStructValue structValue = top as ECStructValue;
                    return structValue?[propertyName.Substring(path + 1)];
                }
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
        private RelationshipInstances m_relationships;

        public IExtendedParameters ExtendedData => m_extendedData;
        public IExtendedParameters ExtendedDataValueSetter => m_extendedData;
        public IECRelationshipInstanceCollection GetRelationshipInstances() => m_relationships ?? (m_relationships = new RelationshipInstances(this));

        public void SetAsString(string propertyName, string value)
        {
            IECPropertyValue propertyValue = this[propertyName];
            if (propertyValue == null)
                throw new ECObjectsException("No property " + propertyName + " in class " + ClassDefinition.Name);
            propertyValue.StringValue = value;
        }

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
            GetRelationshipInstances().Add(relationshipClass, direction, related, null);
        }

        private class RelationshipInstances : List<IECRelationshipInstance>, IECRelationshipInstanceCollection
        {
            private readonly IECInstance m_owner;

            public RelationshipInstances(IECInstance owner)
            {
                m_owner = owner;
            }

            public void Add(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECInstance related, string relationshipInstanceId)
            {
                ECRelationshipInstance relationship = new ECRelationshipInstance(relationshipClass);
                relationship.InstanceId = relationshipInstanceId;
                relationship.Source = direction == RelatedInstanceDirection.Forward ? m_owner : related;
                relationship.Target = direction == RelatedInstanceDirection.Forward ? related : m_owner;
                Add(relationship);
            }

            public IEnumerable<IECRelationshipInstance> GetRelationshipInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            {
                foreach (IECRelationshipInstance relationship in this)
                {
                    IECInstance other = direction == RelatedInstanceDirection.Forward ? (relationship.Source == m_owner ? relationship.Target : null)
                        : (relationship.Target == m_owner ? relationship.Source : null);
                    if (other != null && (relationshipClass == null || relationship.ClassDefinition.Is(relationshipClass))
                        && (relatedClass == null || other.ClassDefinition.Is(relatedClass)))
                        yield return relationship;
                }
            }

            public IEnumerable<IECInstance> GetRelatedInstances(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            {
                foreach (IECRelationshipInstance relationship in GetRelationshipInstances(relationshipClass, direction, relatedClass))
                    yield return direction == RelatedInstanceDirection.Forward ? relationship.Target : relationship.Source;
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
            if (property is ECArrayProperty)
                return new ECArrayValue(property);
            if (property is ECStructProperty)
                return new ECStructValue(property);
            if (property.Type == ECObjects.LongType)
                return new ECLongValue(property);
            return new ECValue(property);
        }

        public IECProperty Property { get; }
        public string AccessString => Property?.Name;
        public virtual bool IsArray => false;
        public void SetToNull() => m_value = null;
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

namespace Bentley.ECObjects.Instance
{
    using Bentley.ECObjects.Schema;

    /// <summary>Follows relationships of instances.</summary>
    public static class ECRelationshipUtility
    {
        /// <summary>
        /// The value that an accessor reaches: "relationship:direction:class" steps joined by '.', then the property
        /// (null where an instance on the way is not related).
        /// </summary>
        public static IECPropertyValue GetRelatedPropertyValue(IECInstance instance, string accessor, object schemaContext)
        {
            string[] steps = accessor.Split('.');
            IECInstance current = instance;
            for (int i = 0; i < steps.Length - 1 && null != current; i++)
            {
                string[] step = steps[i].Split(':');
                IECRelationshipClass relationship = current.ClassDefinition.Schema?[step[0]] as IECRelationshipClass;
                RelatedInstanceDirection direction = (RelatedInstanceDirection)int.Parse(step[1], System.Globalization.CultureInfo.InvariantCulture);
                IECInstance next = null;
                foreach (IECInstance related in current.GetRelationshipInstances().GetRelatedInstances(relationship, direction, null))
                {
                    if (related.ClassDefinition.Name == step[2])
                    {
                        next = related;
                        break;
                    }
                }
                current = next;
            }
            return null == current ? null : current.GetPropertyValue(steps[steps.Length - 1]);
        }
    }
}
