/*
 * Exposes the attribute definitions of a document-management environment through the IAttribute
 * and IAttributeSource interfaces. EnvironmentAttrReader asks the provider for the environment's
 * attribute definitions the first time Attributes is read. It wraps each definition in an
 * EnvAttribute and keeps that list until InvalidateAttributes drops it. EnvAttribute forwards the
 * name, display name and value to the wrapped attribute and reports every value as a string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DmsApi;

namespace PwdiProjectPresentation.Mappings
{
    public class EnvAttribute : IAttribute
    {
        public const string EnvironmentAttributeType = "EnvironmentAttributeType";

        private readonly DmsApi.EnvironmentAttribute _attr;

        public EnvAttribute( DmsApi.EnvironmentAttribute attr)
        {
            _attr = attr;
        }

        public string AttributeType
        {
            get { return EnvironmentAttributeType; }
        }

        public string DisplayName
        {
            get { return _attr.DisplayName; }
        }

        public string Name
        {
            get { return _attr.Name; }
        }

        public Type Type
        {
            get { return typeof(string); }
        }

        public string Value
        {
            // A null underlying value stays null rather than becoming an empty string; any other
            // value is returned through its ToString.
            get { return _attr.Value == null ? null : _attr.Value.ToString(); }
            set { _attr.Value = value; }
        }
    }

    public class EnvironmentAttrReader : IAttributeSource
    {
        private readonly DmsApi.Environment _environment;
        private List<IAttribute> _attrDefs;

        public EnvironmentAttrReader( DmsApi.Environment env)
        {
            _environment = env;
        }

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                // The list is built once and then reused; InvalidateAttributes forces the provider
                // to be queried again on the next read.
                if (_attrDefs == null)
                {
                    _attrDefs = new List<IAttribute>();

                    // Wrappers are added in ascending Name order, so consumers get a stable
                    // ordering whatever order the provider returns.
                    foreach (EnvironmentAttribute attr in
                        PwdiProjectPresentationDms.Dms.Provider.Environment.GetAttributeDefinitions(_environment).OrderBy(ad => ad.Name))
                    {
                        _attrDefs.Add(new EnvAttribute(attr));
                    }
                }
                return _attrDefs;
            }
        }

        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }

        public object AttrSource
        {
            get { return _environment; }
        }

        public string Name
        {
            get { return _environment.Name; }
        }

        public string Type
        {
            get { return SourceType.Environment.ToString(); }
        }
    }
}
