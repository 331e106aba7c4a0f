// Stand-in for the schema model of the maker's Bentley.ECObjects library (not served): schemas, classes and
// properties kept in memory, with custom attributes held as instances.
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;

namespace Bentley.ECObjects.Schema
{
    public interface IECNamed
    {
        string Name { get; }
    }

    public interface IECSchema : IECNamed
    {
        string FullName { get; }
        int VersionMajor { get; }
        int VersionMinor { get; }
        IECClass this[string className] { get; }
        IECClass GetClass(string className);
        IECClass[] GetClasses();
        void AddClass(IECClass ecClass);
    }

    public interface IECProperty : IECNamed
    {
        IECType Type { get; }
        IECClass ClassDefinition { get; set; }
        IECInstance GetCustomAttributes(IECClass customAttributeClass);
        IECInstance GetCustomAttributes(string customAttributeClassName);
        bool IsDefined(string customAttributeClassName);
        void SetCustomAttribute(IECInstance customAttribute);
    }

    public interface IECClass : IECNamed, IEnumerable<IECProperty>
    {
        IECSchema Schema { get; set; }
        string DisplayLabel { get; }
        IECClass[] BaseClasses { get; }
        IECInstance GetCustomAttributes(string customAttributeClassName);
        bool IsDefined(string customAttributeClassName);
        void SetCustomAttribute(IECInstance customAttribute);
        IECProperty this[string propertyName] { get; }
        IECInstance CreateInstance();
        void Add(IECProperty property);
        bool Is(IECClass ecClass);
    }

    /// <summary>A class whose instances relate instances of other classes.</summary>
    public interface IECRelationshipClass : IECClass
    {
        IECRelationshipConstraint Source { get; }
        IECRelationshipConstraint Target { get; }
    }

    /// <summary>One end of a relationship class: the classes it takes, and its custom attributes.</summary>
    public interface IECRelationshipConstraint
    {
        IList<IECClass> ConstraintClasses { get; }
        IECInstance GetCustomAttributes(string customAttributeClassName);
        bool IsDefined(string customAttributeClassName);
        void SetCustomAttribute(IECInstance customAttribute);
    }

    public class ECRelationshipConstraint : IECRelationshipConstraint
    {
        private readonly Dictionary<string, IECInstance> m_customAttributes = new Dictionary<string, IECInstance>();

        public IList<IECClass> ConstraintClasses { get; } = new List<IECClass>();

        public IECInstance GetCustomAttributes(string customAttributeClassName)
        {
            IECInstance instance;
            return m_customAttributes.TryGetValue(customAttributeClassName, out instance) ? instance : null;
        }

        public bool IsDefined(string customAttributeClassName) => m_customAttributes.ContainsKey(customAttributeClassName);

        public void SetCustomAttribute(IECInstance customAttribute)
        {
            m_customAttributes[customAttribute.ClassDefinition.Name] = customAttribute;
        }
    }

    /// <summary>Makes names valid EC names.</summary>
    public static class ECNameValidation
    {
        /// <summary>Turns each __xHHHH__ of an encoded name back into its character.</summary>
        public static bool DecodeFromValidName(ref string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            string decoded = System.Text.RegularExpressions.Regex.Replace(name, "__x([0-9A-Fa-f]{4})__", m => ((char)Convert.ToInt32(m.Groups[1].Value, 16)).ToString());
            bool changed = decoded != name;
            name = decoded;
            return changed;
        }

        /// <summary>Replaces each character that a name may not hold by __xHHHH__.</summary>
        public static bool EncodeToValidName(ref string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            System.Text.StringBuilder encoded = new System.Text.StringBuilder();
            for (int i = 0; i < name.Length; i++)
            {
                char c = name[i];
                bool valid = char.IsLetter(c) || c == '_' || (i > 0 && char.IsDigit(c));
                if (valid && c < 128)
                    encoded.Append(c);
                else
                    encoded.AppendFormat("__x{0:X4}__", (int)c);
            }
            bool changed = encoded.ToString() != name;
            name = encoded.ToString();
            return changed;
        }
    }

    public enum SchemaMatchType { Identical, Exact, LatestCompatible, LatestReadCompatible, LatestWriteCompatible, Latest }

    /// <summary>A source of schemas.</summary>
    public interface IECSchemaLocater
    {
        IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType);
    }

    public interface IECType
    {
        string Name { get; }
    }

    /// <summary>A primitive type (string, long, ...).</summary>
    public sealed class ECPrimitiveType : IECType
    {
        internal ECPrimitiveType(string name, Type clrType)
        {
            Name = name;
            ClrType = clrType;
        }

        public string Name { get; }
        internal Type ClrType { get; }
        public override string ToString() => Name;
    }

    public class ECSchema : IECSchema
    {
        private readonly List<IECClass> m_classes = new List<IECClass>();

        public ECSchema(string name, int versionMajor, int versionMinor)
        {
            Name = name;
            VersionMajor = versionMajor;
            VersionMinor = versionMinor;
        }

        public string Name { get; }
        public int VersionMajor { get; }
        public int VersionMinor { get; }
        public string FullName => string.Format("{0}.{1:00}.{2:00}", Name, VersionMajor, VersionMinor);

        public IECClass this[string className] => m_classes.Find(c => c.Name == className);
        public IECClass GetClass(string className) => this[className];
        public IECClass[] GetClasses() => m_classes.ToArray();

        public void AddClass(IECClass ecClass)
        {
            ecClass.Schema = this;
            m_classes.Add(ecClass);
        }
    }

    public class ECClass : IECClass
    {
        private readonly List<IECProperty> m_properties = new List<IECProperty>();

        public ECClass(string name)
        {
            Name = name;
        }

        public string Name { get; }
        public IECSchema Schema { get; set; }
        public IECProperty this[string propertyName] => m_properties.Find(p => p.Name == propertyName);

        public void Add(IECProperty property)
        {
            property.ClassDefinition = this;
            m_properties.Add(property);
        }

        public virtual IECInstance CreateInstance() => new ECInstance(this);
        /// <summary>The label shown for the class: its name decoded.</summary>
        public string DisplayLabel
        {
            get
            {
                string label = Name;
                ECNameValidation.DecodeFromValidName(ref label);
                return label;
            }
        }
        public IECClass BaseClass { get; set; }
        public IECClass[] BaseClasses => BaseClass == null ? new IECClass[0] : new[] { BaseClass };

        private readonly Dictionary<string, IECInstance> m_customAttributes = new Dictionary<string, IECInstance>();

        public IECInstance GetCustomAttributes(string customAttributeClassName)
        {
            IECInstance instance;
            return m_customAttributes.TryGetValue(customAttributeClassName, out instance) ? instance : null;
        }

        public bool IsDefined(string customAttributeClassName) => m_customAttributes.ContainsKey(customAttributeClassName);

        public void SetCustomAttribute(IECInstance customAttribute)
        {
            m_customAttributes[customAttribute.ClassDefinition.Name] = customAttribute;
        }

        /// <summary>Whether this class is the class given or derives from it.</summary>
        public bool Is(IECClass ecClass)
        {
            for (IECClass c = this; c != null; c = (c as ECClass)?.BaseClass)
            {
                if (c == ecClass || (ecClass != null && c.Name == ecClass.Name && c.Schema?.Name == ecClass.Schema?.Name))
                    return true;
            }
            return false;
        }
        public IEnumerator<IECProperty> GetEnumerator() => m_properties.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ECRelationshipClass : ECClass, IECRelationshipClass
    {
        public ECRelationshipClass(string name) : base(name)
        {
        }

        public IECRelationshipConstraint Source { get; } = new ECRelationshipConstraint();
        public IECRelationshipConstraint Target { get; } = new ECRelationshipConstraint();

        public override IECInstance CreateInstance() => new ECRelationshipInstance(this);
    }

    public class ECProperty : IECProperty
    {
        private readonly Dictionary<string, IECInstance> m_customAttributes = new Dictionary<string, IECInstance>();

        public ECProperty(string name, IECType type)
        {
            Name = name;
            Type = type;
        }

        public string Name { get; }
        public IECType Type { get; }
        public IECClass ClassDefinition { get; set; }

        public IECInstance GetCustomAttributes(IECClass customAttributeClass) => GetCustomAttributes(customAttributeClass.Name);

        public IECInstance GetCustomAttributes(string customAttributeClassName)
        {
            IECInstance instance;
            return m_customAttributes.TryGetValue(customAttributeClassName, out instance) ? instance : null;
        }

        public bool IsDefined(string customAttributeClassName) => m_customAttributes.ContainsKey(customAttributeClassName);

        public void SetCustomAttribute(IECInstance customAttribute)
        {
            m_customAttributes[customAttribute.ClassDefinition.Name] = customAttribute;
        }
    }
}

namespace Bentley.ECObjects.Schema
{
    /// <summary>A property whose value is a struct of named members.</summary>
    public class ECStructProperty : ECProperty
    {
        public ECStructProperty(string name) : base(name, null)
        {
        }
    }

    /// <summary>A property whose value is an array of values of its type.</summary>
    public class ECArrayProperty : ECProperty
    {
        public ECArrayProperty(string name, IECType type) : base(name, type)
        {
        }
    }
}

namespace Bentley.ECObjects
{
    using Bentley.ECObjects.Schema;

    /// <summary>The exceptions of the EC object model.</summary>
    public class ECObjectsException : Exception
    {
        public ECObjectsException(string message) : base(message)
        {
        }

        /// <summary>An argument that is wrong: the message id and the argument's name.</summary>
        public class ArgumentError : ECObjectsException
        {
            public ArgumentError(string messageId, string argumentName)
                : base(string.Format("{0}: {1}", messageId, argumentName))
            {
            }
        }
    }

    /// <summary>The primitive types of the EC object model, and the lookup of schemas.</summary>
    public static class ECObjects
    {
        /// <summary>
        /// Finds a schema in a context (a source of schemas such as a repository connection's provider).
        /// </summary>
        public static IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType,
            object referencingSchema, object schemaContext)
        {
            IECSchemaLocater locater = schemaContext as IECSchemaLocater;
            return locater == null ? null : locater.LocateSchema(schemaName, versionMajor, versionMinor, matchType);
        }

        /// <summary>A schema's full name: "Name.MM.mm".</summary>
        public static string FormatFullSchemaName(string schemaName, int versionMajor, int versionMinor)
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1:00}.{2:00}", schemaName, versionMajor, versionMinor);
        }

        /// <summary>The primitive type of a name as schema files write it (string, int, long, boolean, double, dateTime).</summary>
        public static IECType GetPrimitiveType(string name)
        {
            foreach (IECType type in new[] { StringType, LongType, IntegerType, BooleanType, DoubleType, DateTimeType })
            {
                if (string.Equals(type.Name, name, StringComparison.OrdinalIgnoreCase))
                    return type;
            }
            return StringType;
        }

        public static readonly IECType StringType = new ECPrimitiveType("string", typeof(string));
        public static readonly IECType LongType = new ECPrimitiveType("long", typeof(long));
        public static readonly IECType IntegerType = new ECPrimitiveType("int", typeof(int));
        public static readonly IECType BooleanType = new ECPrimitiveType("boolean", typeof(bool));
        public static readonly IECType DoubleType = new ECPrimitiveType("double", typeof(double));
        public static readonly IECType DateTimeType = new ECPrimitiveType("dateTime", typeof(DateTime));
    }
}

namespace Bentley.ECObjects.Transformation
{
    using Bentley.ECObjects.Schema;

    /// <summary>The schemas of a schema update, by full name, with those they reference.</summary>
    public class SchemaGraphNodeDictionary : System.Collections.Generic.Dictionary<string, IECSchema>
    {
    }

    /// <summary>The maps from the schemas in a repository to those of a schema update.</summary>
    public class SchemaMapCollection : System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<IECSchema, IECSchema>>
    {
    }
}
