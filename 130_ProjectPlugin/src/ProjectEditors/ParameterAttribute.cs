/*
 * Adapts one Revit parameter to the attribute interface. Values are read and written as strings,
 * and the given view type becomes the attribute type.
 */
using ZalteRenPresentation.Mappings;
using Autodesk.Revit.DB;
using System;

namespace ProjectPlugin.ProjectEditors
{
    public class ParameterAttribute : IAttribute
    {
        private Parameter _paramater;
        private ViewType _viewType;

        public ParameterAttribute(Parameter param, ViewType viewType)
        {
            _paramater = param;
            _viewType = viewType;
        }
        
        public string AttributeType => _viewType.ToString();
        /// <summary>
        /// DisplayName is always empty; only Name carries the parameter's definition name.
        /// </summary>
        public string DisplayName => string.Empty;
        public string Name => _paramater.Definition.Name;

        public Type Type => typeof(string);

        public string Value
        {
            get { return _paramater.AsValueString(); }
            set
            {
                // String parameters are set directly; all others are parsed from display text by
                // SetValueString, so the text must match the parameter's display format.
                if (_paramater.StorageType == StorageType.String)
                    _paramater.Set(value);
                else
                    _paramater.SetValueString(value);
            }
        }
    }
}
