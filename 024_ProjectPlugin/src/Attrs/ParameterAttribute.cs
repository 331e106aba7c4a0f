/*
 * Wraps one Revit parameter as a string-typed attribute. It reads the value through the
 * parameter's display string. It writes with Set for string-stored parameters and with
 * SetValueString for all others, and AttributeType reports the view type given at construction.
 */
using System;
using Autodesk.Revit.DB;
using PwdiProjectPresentation.Mappings;

namespace ProjectPlugin.Attrs
{
    /// <summary>
    /// Attribute
    /// </summary>
    public class ParameterAttribute : IAttribute
    {
        private readonly Parameter _paramater;
        /// <summary>
        /// View type passed in by the owning source; family and model sources pass
        /// ViewType.Undefined.
        /// </summary>
        private readonly ViewType _viewType;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="param">Parameter</param>
        /// <param name="viewType">View type</param>
        public ParameterAttribute(Parameter param, ViewType viewType)
        {
            _paramater = param;
            _viewType = viewType;
        }

        /// <summary>
        /// Attribute name
        /// </summary>
        public string Name => _paramater.Definition.Name;

        /// <summary>
        /// Attribute type
        /// </summary>
        public Type Type => typeof(string);

        /// <summary>
        /// Value
        /// </summary>
        public string Value
        {
            // Reads the formatted display string rather than the raw stored value, so numeric
            // values come back as the user would see them.
            get { return _paramater.AsValueString(); }
            set
            {
                // String-stored parameters take the text as-is; other storage types parse it
                // through SetValueString. Both calls change the model, so the setter has to run
                // where Revit allows modification, such as inside a transaction.
                if (_paramater.StorageType == StorageType.String)
                    _paramater.Set(value);
                else
                    _paramater.SetValueString(value);
            }
        }

        /// <inheritdoc />
        public string DisplayName => "";

        /// <inheritdoc />
        public string AttributeType => _viewType.ToString();
    }
}
