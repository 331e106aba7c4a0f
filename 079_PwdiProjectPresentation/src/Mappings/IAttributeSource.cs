/*
 * Wraps project, connected-project and environment properties as IAttribute values and groups them
 * into IAttributeSource readers. ProjectAttrReader and EnvironmentAttrReader build their attribute
 * list on the first read of Attributes. They keep that list until InvalidateAttributes clears it,
 * so later reads return the same list. PwAttrHelper extension methods create one reader per
 * project attribute source or per environment of a connection. The project and environment
 * wrappers write values back into the wrapped objects, while the connected wrapper ignores writes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

using PwdiProject;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Mappings
{
    public class ProjectAttribute : IAttribute
    {
        /// <summary>
        /// Returned as AttributeType so consumers can tell these wrappers apart from the connected
        /// and environment kinds.
        /// </summary>
        public const string RichProjectAttributeType = "RichProjectAttributeType";
        private DmsApi.ProjectFolderProperty _property = null;
        private static readonly string ProjectPrefix = "PROJECT_";

        public string RawName { get { return _property.Name; } }

        public ProjectAttribute( DmsApi.ProjectFolderProperty prop)
        {
            _property = prop;
        }
        public string Name
        {
            get {
                // Strips the prefix for display: "PROJECT_Name" becomes "Name", while RawName
                // keeps the full name.
                if (_property.Name.StartsWith(ProjectPrefix))
                    return _property.Name.Substring(ProjectPrefix.Length);
                return _property.Name; }
        }

        public Type Type { get { return typeof(String) ; } }

        public string Value
        {
            // A null value stays null rather than becoming an empty string; other values go
            // through ToString.
            get {  return _property.Value == null ? null : _property.Value.ToString(); }
            // The value is written straight into the wrapped property object.
            set { _property.Value = value; }
        }

        public string AttributeType {  get { return RichProjectAttributeType; } }

        public string DisplayName
        {
            get { return _property.DisplayName; }
        }

       
    }

    public class ConnectProjectAttribute : IAttribute
    {
        public const string ConnectProjectAttributeType = "ConnectProjectAttributeType";
        private Bentley.Connect.Client.API.V1.Interface.IProjectProperty _property = null;

        public ConnectProjectAttribute(Bentley.Connect.Client.API.V1.Interface.IProjectProperty prop)
        {
            _property = prop;
        }

        public string AttributeType => ConnectProjectAttributeType;
        /// <summary>
        /// Always an empty string, unlike the project and environment wrappers, which pass
        /// DisplayName through.
        /// </summary>
        public string DisplayName => "";
        public string Name => _property.Name;
        public Type Type => typeof(string);
        public string Value { get => _property.Value; set { /* no setting support for now */ } }
    }

    public class ProjectAttrReader : IAttributeSource
    {
        /// <summary>
        /// Null means not yet loaded; Attributes fills it and InvalidateAttributes resets it.
        /// </summary>
        private List<IAttribute> _attrDefs;
        private readonly ProjectAttributesSource _projectAttrSrc;

        public ProjectAttrReader(ProjectAttributesSource pas)
        {
            _projectAttrSrc = pas;
        }

        private IEnumerable<IAttribute> GetWorkareaAttributes()
        {
            var rv = new List<IAttribute>();
            // Each early return yields an empty list rather than null, so a missing work area,
            // missing connection or failed login adds no attributes.
            if (_projectAttrSrc.WorkArea == null)
                return rv;

            var connection = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(_projectAttrSrc.WorkArea.RepositoryId);
            if (connection == null)
                return rv;

            if (!connection.IsLoggedIn)
            {
                // Pending Windows Forms messages are pumped before the login call.
                System.Windows.Forms.Application.DoEvents();
                connection.Login();
            }
            // Checked again because Login may not succeed.
            if (!connection.IsLoggedIn)
                return rv;


            var props = PwdiProjectPresentationDms.Dms.Provider.Folder.GetProperties(_projectAttrSrc.WorkArea.RepositoryId);
            // ProjectTypeId is left out and the rest are sorted by name, so the order is the same
            // on every load.
            foreach (var p in props.Where(p => p.Name != "ProjectTypeId").OrderBy(p => p.Name))
            {
               rv.Add(new ProjectAttribute(p));
            }
            return rv;
        }

        private IEnumerable<IAttribute> GetProjectWiseAttributes()
        {
            var rv = new List<IAttribute>();
            // An exception from the Connect client is reported through the message provider
            // instead of propagating, and whatever was added before the failure is returned.
            try
            {
                if (String.IsNullOrEmpty(_projectAttrSrc.ConnectedProjectId) )
                    return rv;
                var pcps = ConnectClient.ConnectClient.Instance.GetProjectProperties(_projectAttrSrc.ConnectedProjectId);
                if (pcps != null )
                {
                    // Only properties flagged Display are included.
                    foreach (var p in pcps.Where(p => p.Display))
                    {
                        rv.Add(new ConnectProjectAttribute(p));
                    }
                }

            }
            catch 
            {
                Messages.Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.RichProjectSource_Attributes_Failed_to_access_CONNECTED_project_attributes, true);
            }

            return rv;
        }

        public IEnumerable<IAttribute> Attributes
        {
            get {
                // Work-area attributes come first, then connected ones. The combined list is
                // cached, so login and service calls happen only on the first read after
                // construction or invalidation.
                if (_attrDefs == null)
                {
                    _attrDefs = new List<IAttribute>();
                    _attrDefs.AddRange(GetWorkareaAttributes());
                    _attrDefs.AddRange(GetProjectWiseAttributes());
                }
                return _attrDefs; }
        }


        public void InvalidateAttributes()
        {
            _attrDefs = null;
        }

        public object AttrSource { get { return _projectAttrSrc; } }

        public string Name
        {
            get {
                return _projectAttrSrc.Name; }
        }

        public string Type
        {
            get { return SourceType.Project.ToString(); }
        }
    }

    public class EnvAttribute : IAttribute
    {
        public const string EnvironmentAttributeType = "EnvironmentAttributeType";
        private readonly DmsApi.EnvironmentAttribute _attr = null;

        public EnvAttribute(DmsApi.EnvironmentAttribute attr)
        {
            _attr = attr;
        }

        public string AttributeType
        {
            get { return EnvironmentAttributeType;  }
        }

        public string DisplayName
        {
            get { return _attr.DisplayName; }
        }

        public string Name
        {
            get { return _attr.Name;}
        }

        public Type Type
        {
            get { return typeof(String); }
        }

        public string Value
        {
            get { return _attr.Value == null ? null : _attr.Value.ToString(); }
            set { _attr.Value = value; }
        }
    }

    public class EnvironmentAttrReader : IAttributeSource
    {
        private readonly DmsApi.Environment _environment;
        private List<IAttribute> _attrDefs;
        public EnvironmentAttrReader(DmsApi.Environment env)
        {
            _environment = env;
        }

        public IEnumerable<IAttribute> Attributes
        {
            get
            {
                if (_attrDefs == null)
                {
                    _attrDefs = new List<IAttribute>();
                    // Definitions are fetched once, sorted by name and cached until invalidated.
                    foreach (var ad in PwdiProjectPresentationDms.Dms.Provider.Environment.GetAttributeDefinitions(_environment).OrderBy(ad => ad.Name))
                    {
                        _attrDefs.Add(new EnvAttribute(ad));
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
        { get { return _environment; } }

        public string Name
        {
            get { return _environment.Name; }
        }

        public string Type
        {
            get { return SourceType.Environment.ToString(); }
        }
    }

    public static class PwAttrHelper
    {
        public static List<IAttributeSource> 
            GetProjectAttributeSources(this Project project, bool useCachedValues = false)
        {
            using (new ScopesLogger())
            {
                var rv = new List<IAttributeSource>();
                // One ProjectAttrReader is made per source; no reader loads anything until its
                // Attributes is read.
                rv.AddRange(project.ProjectAttributesSources.Select(rp => new ProjectAttrReader(rp)));
                return rv;
            }
        }

        public static List<IAttributeSource>
         GetEnvironmentAttributeSources(this DmsApi.Interfaces.IConnection connenction)
        {
            using (new ScopesLogger())
            {
                var rv = new List<IAttributeSource>();
                // A null connection gives an empty list rather than an exception.
                if (connenction != null)
                {
                    // Environments are ordered by name, so the readers come out alphabetically.
                    var environments = connenction.Environments.OrderBy(e => e.Name);
                    rv.AddRange(environments.Select(e => new EnvironmentAttrReader(e)));
                }
                return rv;
            }
        }
        
    }
}
