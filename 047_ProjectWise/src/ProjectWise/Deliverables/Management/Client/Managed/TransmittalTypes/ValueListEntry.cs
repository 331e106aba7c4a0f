/*
 * Defines entries of a field's value list: a value with a description and URI, and a subtype that
 * adds an id, code and display value.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class ValueListEntry
    {
        public string Value;
        public string Description;
        public string Uri;
    }

    public class EBValueListEntry : ValueListEntry
    {
        public string Id;
        public string Code;
        public string DisplayValue;
    }
}
