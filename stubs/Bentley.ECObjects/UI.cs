// Stand-in for the property-display helpers of the maker's Bentley.ECObjects library (not served).
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.UI
{
    public static class ECPropertyPane
    {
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
