using System.Collections.Generic;

namespace IssuesPresentation.FormRender
{
    /// <summary>
    /// Which issue property each control of a form shows (the form definition's data bindings)
    /// </summary>
    public class BindingMap
    {
        public BindingMap()
        {
            ElementToProperty = new Dictionary<string, string>();
        }

        public Dictionary<string, string> ElementToProperty { get; private set; }

        /// <summary>
        /// The property a control shows; null when the form binds the control to none
        /// </summary>
        public string CreateElementBinding(string elementId)
        {
            string property;
            return ElementToProperty.TryGetValue(elementId, out property) ? property : null;
        }
    }
}
