/*
 * Read-only wrapper that shows an attribute's name and value and tells whether it is a
 * ProjectAttribute.
 */
using PwdiProjectPresentation.Mappings;

namespace PwdiProjectPresentation.Editors
{
    public class AttributeWithValue
    {
        public AttributeWithValue(IAttribute attr)
        {
            // Stored as given. Name and Value read through it on every access.
            _attr = attr;
        }

        IAttribute _attr;
        public string Name
        {
            get
            {
                return _attr.Name;
            }
        }
        public string Value
        {
            get
            {
                return _attr.Value;
            }
        }
        public bool IsWorkAreaAttr
        {
            get
            {
                // True only when the wrapped attribute is a ProjectAttribute.
                return _attr is ProjectAttribute;
            }
        }
        public bool IsProjectWiseAttr
        {
            get
            {
                // Same type test as IsWorkAreaAttr, so both flags always agree.
                return _attr is ProjectAttribute;
            }
        }
    }
}
