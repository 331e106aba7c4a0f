// Stand-in for the property-display helpers of the maker's Bentley.ECObjects library (not served).
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.UI
{
    public static class ECPropertyPane
    {
        /// <summary>The extended types that a property pane shows with their own editors.</summary>
        public enum PropertyExtendedType
        {
            Default = 0,
            Size = 1,
            Date = 2,
        }

        private static readonly Schema.ECClass s_category = Class("Category", "Name", "DisplayLabel", "Description", "Priority", "Expand");
        private static readonly Schema.ECClass s_priority = Class("PropertyPriority", "Priority");

        private static Schema.ECClass Class(string name, params string[] properties)
        {
            Schema.ECClass ecClass = new Schema.ECClass(name);
            foreach (string property in properties)
                ecClass.Add(new Schema.ECProperty(property, property == "Priority" || property == "Standard" ? ECObjects.IntegerType : property == "Expand" ? ECObjects.BooleanType : ECObjects.StringType));
            return ecClass;
        }

        /// <summary>A category that fields are grouped in: its name, label, description, priority and whether it is expanded.</summary>
        public static IECInstance CreateCategory(string name, string label, string description, int priority, bool expand = false)
        {
            IECInstance category = s_category.CreateInstance();
            category["Name"].StringValue = name;
            category["DisplayLabel"].StringValue = label;
            category["Description"].StringValue = description;
            category["Priority"].NativeValue = priority;
            category["Expand"].NativeValue = expand;
            return category;
        }

        /// <summary>The priority of a field within its category.</summary>
        public static IECInstance CreatePriorityAttribute(int priority)
        {
            IECInstance attribute = s_priority.CreateInstance();
            attribute["Priority"].NativeValue = priority;
            return attribute;
        }

        /// <summary>An extended type attribute of the name given (its "Standard" value the type's number).</summary>
        public static IECInstance CreateExtendedType(string name)
        {
            IECInstance attribute = Class("ExtendType", "Name", "Standard").CreateInstance();
            attribute["Name"].StringValue = name;
            return attribute;
        }

        /// <summary>The extended (display) type of a property: -1 where it has none.</summary>
        public static int GetExtendedType(IECProperty property)
        {
            return -1;
        }
    }

    public static class ECMultiInstancePropertyAdapter
    {
        /// <summary>The text shown for a value.</summary>
        public static string GetDefaultDisplayString(IECPropertyValue value)
        {
            return value == null || value.IsNull ? string.Empty : value.StringValue;
        }
    }
}
