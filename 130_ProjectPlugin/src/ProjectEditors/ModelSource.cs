/*
 * Exposes a project document's project-information parameters as editable attributes and names the
 * source after the model file. The attribute list is built on first read and cached until
 * InvalidateAttributes sets it back to null. Name prefers the central model's file name for a
 * local copy, so sources for local copies share the central name when the central path can be
 * found.
 */
using System.Collections.Generic;
using ZalteRenPresentation.Mappings;
using Autodesk.Revit.DB;
using System.Linq;
using System.IO;
using ProjectPlugin.Utils;

namespace ProjectPlugin.ProjectEditors
{
    public class ModelSource : IAttributeSource
    {
        private List<IAttribute> _attrDefs;
        private Document _document;

        public ModelSource(Document document)
        {
            _document = document;
        }

        #region IAttributeSource Members

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (null == _attrDefs)
                {
                    _attrDefs = new List<IAttribute>();
                    var paraeters = new Dictionary<string, Parameter>();
                    // Reads ProjectInformation without a null check; AttrHelper creates this
                    // source only when it is present.
                    foreach (Parameter param in _document.ProjectInformation.Parameters)
                    {
                        if (!paraeters.ContainsKey(param.Definition.Name) &&
                            param.Definition.Name != "ZalteRenId")
                            paraeters.Add(param.Definition.Name, param);
                    }
                    foreach (var key in paraeters.Keys.OrderBy(s => s))
                    {
                        var internalDefinition = paraeters[key].Definition as InternalDefinition;
                        // Internal definitions marked not visible are hidden; definitions that are
                        // not internal are always kept.
                        if(null != internalDefinition && !internalDefinition.Visible)
                            continue;
                        _attrDefs.Add(new ParameterAttribute(paraeters[key], ViewType.Undefined));
                        
                    }                    
                }
                return _attrDefs;
            }
        }

        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }
        
        public object AttrSource => _document;

        public string Name
        {
            get
            {
                // A document that has never been saved has no path, so its title is used.
                if (string.IsNullOrEmpty(_document.PathName))
                    return _document.Title;
                string centralFile = _document.PathName;
                // For a local copy the central file's path replaces the local path when it can be
                // found; an empty result keeps the local path.
                if (RevitUtils.IsLocalCopy(_document))
                {
                    string cf = Application.Instance.GetCentralFilePath(centralFile);
                    if(!string.IsNullOrEmpty(cf))
                        centralFile = cf;
                }
                // Only the file name with its extension is returned, so the folder part of the
                // path is dropped.
                return Path.GetFileName(centralFile);
            }
        }

        public string Type => SourceType.Model.ToString();

        #endregion
    }
}
