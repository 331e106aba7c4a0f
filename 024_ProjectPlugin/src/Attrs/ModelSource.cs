/*
 * Exposes the project information parameters of a Revit document as attributes, using the same
 * collect, de-duplicate and sort steps as the family source. It also drops internal definitions
 * that are not visible. The list is built on first read and kept until InvalidateAttributes clears
 * it. Name gives a short label for the model. It is the title for an unsaved document, otherwise
 * the file name of its path. For a local copy it uses the central file path when
 * Application.Instance can supply one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Mappings;
using ProjectPlugin.Utils;

namespace ProjectPlugin.Attrs
{
    /// <summary>
    /// Source of project attributes
    /// </summary>
    // ReSharper disable once ClassNeverInstantiated.Global
    public class ModelSource : IAttributeSource
    {
        private readonly Document _document;
        /// <summary>
        /// Cached attribute list; null means it must be rebuilt on the next read of Attributes.
        /// </summary>
        private List<IAttribute> _attrDefs;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="document">Document</param>
        public ModelSource(Document document)
        {
            _document = document;
        }

        /// <summary>
        /// Attributes enumerable
        /// </summary>
        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (_attrDefs == null)
                {
                    _attrDefs = new List<IAttribute>();
                    IDictionary<string, Parameter> map = new Dictionary<string, Parameter>();
                    // Reads only the ProjectInformation element's parameters, not parameters of
                    // other elements in the model.
                    foreach (Parameter param in _document.ProjectInformation.Parameters)
                    {
                        // A repeated definition name keeps the first parameter seen, and
                        // "PwdiProjectId" is never exposed as an attribute.
                        if (!map.ContainsKey(param.Definition.Name) && param.Definition.Name != "PwdiProjectId")
                        {
                            map.Add(param.Definition.Name, param);
                        }
                    }
                    foreach (string k in map.Keys.OrderBy(s => s))
                    {
                        var prop = map[k].Definition as InternalDefinition;
                        // Definitions that are not InternalDefinition are always kept; internal
                        // ones are kept only when Visible is true, so hidden parameters never
                        // reach the attribute list.
                        if (prop == null || prop.Visible)
                        {
                            _attrDefs.Add(new ParameterAttribute(map[k], ViewType.Undefined));
                        }
                    }
                }
                return _attrDefs;
            }
        }

        /// <inheritdoc />
        public void InvalidateAttributes()
        {
            // Clearing the cache makes the next Attributes read re-query the project information.
            _attrDefs = null;
        }

        /// <summary>
        /// Source
        /// </summary>
        public object AttrSource => _document;

        /// <summary>
        /// Name
        /// </summary>
        public string Name
        {
            get
            {
                // An empty PathName means the document has never been saved, so the title is the
                // only usable name.
                if (string.IsNullOrEmpty(_document.PathName))
                    return _document.Title;
                string filePath = _document.PathName;
                // For a local copy the name comes from the central model; if GetCentralFilePath
                // returns null or empty, the local file path is kept.
                if (RevitUtils.IsLocalCopy(_document))
                {
                    string centralFilePath = Application.Instance.GetCentralFilePath(filePath);
                    if (!string.IsNullOrEmpty(centralFilePath))
                    {
                        filePath = centralFilePath;
                    }
                }
                // Only the file name with extension is returned; for a path ending in
                // "\Models\Tower.rvt" the name is "Tower.rvt".
                return Path.GetFileName(filePath);
            }
        }

        /// <summary>
        /// Source of attribute, e.g. Sheet or Model
        /// </summary>
        public string Type => SourceType.Model.ToString();
    }
}
