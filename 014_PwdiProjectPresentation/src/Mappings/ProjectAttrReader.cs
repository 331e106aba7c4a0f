/*
 * Collects the attributes of a project from two places and presents them as IAttribute objects.
 * ProjectAttrReader takes work-area folder properties from the document-management provider and
 * wraps them as ProjectAttribute. It adds the displayed properties of the connected project,
 * fetched through the connect client and wrapped as ConnectProjectAttribute. Each lookup returns
 * an empty list when its prerequisites are missing, and the combined list is cached until
 * InvalidateAttributes clears it. ProjectAttribute reports its name without the PROJECT_ prefix,
 * while RawName keeps the stored name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PwdiProjectPresentation.ProjectPresentation;
using SolriLia;

using DmsApi.Interfaces;
using PwdiProject;
using DesignMetrics;

namespace PwdiProjectPresentation.Mappings
{
    public class ProjectAttribute : IAttribute
    {
        public const string RichProjectAttributeType = "RichProjectAttributeType";

        private readonly DmsApi.ProjectFolderProperty _property;

        public ProjectAttribute( DmsApi.ProjectFolderProperty prop)
        {
            _property = prop;
        }

        /// <summary>
        /// Raw String name
        /// </summary>
        public string RawName
        {
            get { return _property.Name; }
        }

        const string ProjectPrefix = "PROJECT_";

        public string Name
        {
            get 
            {
                // Only a leading prefix is removed: "PROJECT_Phase" yields "Phase", while "Phase"
                // and "MY_PROJECT_Phase" are returned unchanged.
                if (_property.Name.StartsWith(ProjectPrefix))
                {
                    return _property.Name.Substring(ProjectPrefix.Length);
                }
                
                return _property.Name; 
            }
        }
        public Type Type
        {
            get { return typeof(string); }
        }
        public string Value
        {
            // Null stays null and other values go through ToString; the setter stores the string
            // itself on the underlying property.
            get { return _property.Value == null ? null : _property.Value.ToString(); }
            set { _property.Value = value; }
        }
        public string AttributeType
        {
            get { return RichProjectAttributeType; }
        }
        public string DisplayName
        {
            get { return _property.DisplayName; }
        }
    }

    public class ConnectProjectAttribute : IAttribute
    {
        public const string ConnectProjectAttributeType = "ConnectProjectAttributeType";

        private readonly Bentley.Connect.Client.API.V1.Interface.IProjectProperty _property;

        public ConnectProjectAttribute(Bentley.Connect.Client.API.V1.Interface.IProjectProperty prop)
        {
            _property = prop;
        }

        public string AttributeType
        {
            get { return ConnectProjectAttributeType; }
        }

        public string DisplayName
        {
            // the Project property - Name/Value collection may not supply the description
            // and we prefer not to access the web service to fill-in these gaps
            get { return ""; }
        }

        public string Name
        {
            get { return _property.Name; }
        }

        public Type Type
        {
            get { return typeof(string); }
        }

        public string Value
        {
            get
            {
                return _property.Value;
            }
            set
            {
            }
        }
    }

    public class ProjectAttrReader: IAttributeSource
    {
        private readonly PwdiProject.ProjectAttributesSource _projectAttrSrc;
        private List<IAttribute> _attrDefs;

        #region Ctor
        public ProjectAttrReader(PwdiProject.ProjectAttributesSource pas)
        {
            _projectAttrSrc = pas;
        }

        private IEnumerable<IAttribute> GetWorkareaAttributes()
        {
            List<IAttribute> attrs = new List<IAttribute>();
            // With no work area there is nothing to query, so the empty list is returned.
            if (_projectAttrSrc.WorkArea == null)
            {
                return attrs;
            }

            IConnection connection = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(_projectAttrSrc.WorkArea.RepositoryId);
            if (connection == null)
            {
                return attrs;
            }

            // A single login attempt is made; if the connection is still not logged in afterwards,
            // no work-area attributes are returned.
            if (!connection.IsLoggedIn)
                connection.Login();
            if (!connection.IsLoggedIn)
                return attrs;

            // Properties are read by the work area's repository id and added in ascending name
            // order.
            foreach (DmsApi.ProjectFolderProperty property in PwdiProjectPresentationDms.Dms.Provider.Folder
                                .GetProperties(_projectAttrSrc.WorkArea.RepositoryId)
                                .Where(p => p.Name != "ProjectTypeId") // this one will be added in RichProjectSource
                                .OrderBy(p => p.Name))
            {

                attrs.Add(new ProjectAttribute(property));
            }

            return attrs;
        }

        private IEnumerable<IAttribute> GetProjectWiseAttributes()
        {
            List<IAttribute> attrs = new List<IAttribute>();

            // Any exception from the connect client or from wrapping is reported as an error
            // message and swallowed. Attributes gathered before the failure are still returned, so
            // callers never see the exception.
            try
            {
                // A project with no connected id has no connected attributes to fetch.
                if (string.IsNullOrEmpty(_projectAttrSrc.ConnectedProjectId))
                {
                    return attrs;
                }

                Bentley.Connect.Client.API.V1.Interface.IProjectProperty[] projectProperties
                    = PwdiProjectPresentation.ConnectClient.ConnectClient.Instance.GetProjectProperties(_projectAttrSrc.ConnectedProjectId);
                if (projectProperties != null)
                {
                    // Only properties flagged for display are wrapped; the rest are dropped.
                    foreach (Bentley.Connect.Client.API.V1.Interface.IProjectProperty property in
                        projectProperties.Where(p => p.Display))
                    {
                        attrs.Add(new ConnectProjectAttribute(property));
                    }
                }
            }
            catch
            {
                // if something goes wrong - skip Connect attribute catching
                Messages.Ump.Provider.WriteError(LocalizedStrings.RichProjectSource_Attributes_Failed_to_access_CONNECTED_project_attributes, true);
            }
            
            return attrs;
        }

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (_attrDefs == null)
                {
                    // Work-area attributes come first, then connected-project attributes; both are
                    // fetched only on the first read, and the list is reused until
                    // InvalidateAttributes.
                    _attrDefs = new List<IAttribute>();
                    //NOTE: special checks are required in RichProjectSource
                    _attrDefs.AddRange(GetWorkareaAttributes());
                    _attrDefs.AddRange(GetProjectWiseAttributes());
                }
                return _attrDefs;
            }
        }

        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }
        #endregion

        #region IAttributeDefSource Members

        public object AttrSource
        {
            // Returns the wrapped ProjectAttributesSource, not this reader.
            get { return _projectAttrSrc; }
        }

        public string Name
        {
            get { return _projectAttrSrc.Name; }
        }

        public string Type
        {
            get { return SourceType.Project.ToString(); }
        }

        #endregion
    }
}
