// Stand-in for the maker's EC presentation services (not served): navigation nodes, image keys and images, views,
// content groups and their field display info, the services that route a host's calls to the providers, and the
// plug-in bases (Bentley.EC.Plugin) whose providers the framework loads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using Bentley.Collections;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;

namespace Bentley.EC.Presentation
{
    public static class PresentationConstants
    {
        /// <summary>The syntax of a field's property accessor: an EC expression.</summary>
        public const string ACCESSORSYNTAX_ECEXPRESSION = "ECExpression";

        /// <summary>How a content group is shown.</summary>
        public const string DISPLAYTYPE_COMBOBOX = "ComboBox";
        public const string DISPLAYTYPE_FLEXIBLELIST = "FlexibleList";
        public const string DISPLAYTYPE_PROPERTYPANE = "PropertyPane";
        public const string DISPLAYTYPE_TABS = "Tabs";
        public const string DISPLAYTYPE_VERTICALFLOW = "VerticalFlow";

        /// <summary>The attribute of a field that shows an image: the moniker of the image.</summary>
        public const string FIELDATTRIBUTE_IMAGEMONIKER = "ImageMoniker";
    }


    /// <summary>The key of a navigation node: a typed key that the presentation layer hands around.</summary>
    public class PresentationKey : ECTypedKey
    {
        public PresentationKey(ECTypedKey key)
            : base(key.TypeSystem, key.SchemaName, key.ClassName, key.InstanceId)
        {
        }
    }

    /// <summary>Helpers of the presentation layer.</summary>
    public static class Utility
    {
        /// <summary>Restricts criteria to the instances of a folder (their DocumentParent is the folder the criterion names).</summary>
        public static void AddFolderViewCriteria(Bentley.EC.Persistence.Query.WhereCriteria criteria, Bentley.ECObjects.Schema.IECSchema schema, WhereCriterion folderCriterion)
        {
            WhereCriteria folder = new WhereCriteria();
            folder.Add(folderCriterion);
            criteria.Add(new RelatedCriterion(new RelatedClassSpecifier(schema, null, "DocumentParent", Bentley.ECObjects.Instance.RelatedInstanceDirection.Forward, "DMSFolder"), folder));
        }
    }
}

namespace Bentley.EC.Presentation.Navigation
{
    /// <summary>A node of the navigation tree: the key of what it shows, its label and images.</summary>
    public class NavNode : Bentley.EC.AbstractUI.AUIDisplayItem
    {
        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();

        public NavNode(ECTypedKey key)
            : base(key as PresentationKey ?? new PresentationKey(key))
        {
        }

        public NavNode(string typeSystem, string schemaName, string className, string instanceId)
            : this(new ECTypedKey(typeSystem, schemaName, className, instanceId))
        {
        }

        public NavNode(string typeSystem, string className, string instanceId)
            : this(new ECTypedKey(typeSystem, null, className, instanceId))
        {
        }

        public string Label { get; set; }
        public string Description { get; set; }
        public string CollapsedImageID { get; set; }
        public string ExpandedImageID { get; set; }
        public bool HasChildren { get; set; }
        public bool Selectable { get; set; } = true;
        public bool IsFileBacked { get; set; }
        public NavNode ParentNode { get; set; }
        public IExtendedParameters ExtendedData => m_extendedData;
        public IExtendedParameters ExtendedDataValueSetter => m_extendedData;
    }

    /// <summary>The navigation service, routing to the navigation provider of a connection's plug-in.</summary>
    public class NavigationService
    {
        private static readonly List<Bentley.EC.Plugin.NavigationProvider> s_providers = new List<Bentley.EC.Plugin.NavigationProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(Bentley.EC.Plugin.NavigationProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        private static Bentley.EC.Plugin.NavigationProvider Find(RepositoryConnection connection)
        {
            lock (s_providers)
            {
                Bentley.EC.Plugin.NavigationProvider provider = s_providers.Find(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID);
                if (provider == null)
                    throw new InvalidOperationException("No navigation provider for " + connection.RepositoryIdentifier.ECPluginID);
                return provider;
            }
        }

        public virtual NavNode GetNodeFromKey(RepositoryConnection connection, NavNode parentNode, ECTypedKey key, IExtendedParameters extendedParameters)
        {
            return Find(connection).GetNodeFromKey(connection, parentNode, key, extendedParameters);
        }

        public virtual PageableContainer<NavNode> GetChildren(RepositoryConnection connection, NavNode parent, int pageSize, IExtendedParameters extendedParameters)
        {
            Bentley.EC.Plugin.NavigationProvider provider = Find(connection);
            return parent == null ? provider.GetRootNodes(connection, extendedParameters) : provider.GetChildren(connection, parent, pageSize, extendedParameters);
        }

        public virtual NavNode GetParent(RepositoryConnection connection, NavNode node, IExtendedParameters extendedParameters)
        {
            return Find(connection).GetParent(connection, node, extendedParameters);
        }

        public virtual NavNode GetNodeByMoniker(RepositoryConnection connection, string moniker, IExtendedParameters extendedParameters)
        {
            return Find(connection).GetNodeByMoniker(connection, moniker, extendedParameters);
        }

        public virtual string GetMonikerByNode(RepositoryConnection connection, NavNode node, IExtendedParameters extendedParameters)
        {
            return Find(connection).GetMonikerByNode(connection, node, extendedParameters);
        }
    }

    /// <summary>Maps navigation nodes to rows: the key, label and description of each node.</summary>
    public class NavNodeViewMapper : Bentley.EC.Presentation.Content.IElementToDatasetMapper
    {
        public void AddElementToDataset(RepositoryConnection connection, Bentley.EC.Presentation.View.ContentGroup contentGroup, object element, DataSet dataSet)
        {
            NavNode node = (NavNode)element;
            DataTable table = dataSet.Tables.Contains("NavNodes") ? dataSet.Tables["NavNodes"] : dataSet.Tables.Add("NavNodes");
            if (table.Columns.Count == 0)
            {
                table.Columns.Add("Key");
                table.Columns.Add("Label");
                table.Columns.Add("Description");
            }
            table.Rows.Add(node.Key?.ToString(), node.Label, node.Description);
        }
    }

    public static class NavigationServiceFactory
    {
        private static readonly NavigationService s_service = new NavigationService();

        public static NavigationService GetService() => s_service;
    }
}

namespace Bentley.EC.Presentation.Image
{
    /// <summary>Names an image: its type (icon set) and id within it, and its size.</summary>
    public class ImageKey
    {
        public ImageKey(string type, string id)
        {
            Type = type;
            ID = id;
        }

        public ImageKey(string type, string id, Size size)
            : this(type, id)
        {
            Size = size;
        }

        public string Type { get; set; }
        public string ID { get; set; }
        public Size Size { get; set; }

        /// <summary>The key as text: "type://id".</summary>
        public override string ToString() => Type + "://" + ID;
    }

    /// <summary>The image service, routing to the image provider of a connection's plug-in.</summary>
    public class ImageService
    {
        private static readonly List<Bentley.EC.Plugin.ImageProvider> s_providers = new List<Bentley.EC.Plugin.ImageProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(Bentley.EC.Plugin.ImageProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        /// <summary>
        /// The image of the first provider that has it, else null: the providers of the connection's plug-in first, then
        /// the others (each answers the image keys of its own types only, as the ODS image provider its ODS icons).
        /// </summary>
        public virtual ECImage GetImage(RepositoryConnection connection, ImageKey key)
        {
            List<Bentley.EC.Plugin.ImageProvider> providers;
            lock (s_providers)
                providers = s_providers.FindAll(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID)
                    .Concat(s_providers.FindAll(p => p.GetECPluginIdentifier(connection.Session).ECPluginID != connection.RepositoryIdentifier.ECPluginID)).ToList();
            foreach (Bentley.EC.Plugin.ImageProvider provider in providers)
            {
                ECImage image = provider.GetImage(connection, key, null);
                if (image != null)
                    return image;
            }
            return null;
        }
    }

    public static class ImageServiceFactory
    {
        private static readonly ImageService s_service = new ImageService();

        public static ImageService GetService() => s_service;
    }

    /// <summary>An image with the key it was asked for.</summary>
    public class ECImage
    {
        public ECImage()
        {
        }

        public ECImage(ImageKey key)
        {
            Key = key;
        }

        public ImageKey Key { get; set; }
        public System.Drawing.Image Image { get; set; }
        public bool IsDefault { get; set; }
        public string SuggestedFileName { get; set; }
    }
}

namespace Bentley.EC.Presentation.View
{
    /// <summary>A group of content: its queries and the fields shown.</summary>
    public class ContentGroup
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public string DisplayType { get; set; }
        public List<ECQuery> Queries { get; set; } = new List<ECQuery>();
        public List<FieldDisplayInfo> FieldDisplayInfos { get; set; } = new List<FieldDisplayInfo>();
        /// <summary>The groups shown inside this one (tabs, flows).</summary>
        public List<ContentGroup> ContentGroups { get; set; } = new List<ContentGroup>();
        public Hashtable CustomAttributes { get; } = new Hashtable();
    }

    /// <summary>A view of an instance: its id, label, description and the content groups it shows.</summary>
    public class ECView
    {
        public string Id { get; set; }
        public string Label { get; set; }
        public string Description { get; set; }
        public List<ContentGroup> ContentGroups { get; set; } = new List<ContentGroup>();
    }

    /// <summary>The view service, routing to the view providers of a connection's plug-in.</summary>
    public class ViewService
    {
        private static readonly List<Bentley.EC.Plugin.ViewProvider> s_providers = new List<Bentley.EC.Plugin.ViewProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(Bentley.EC.Plugin.ViewProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        /// <summary>The view of a navigation node (null: the root) as the providers of the connection's plug-in fill it.</summary>
        public virtual ECView GetView(RepositoryConnection connection, NavNode navNode, string[] requiredFields, IExtendedParameters extendedParameters)
        {
            List<Bentley.EC.Plugin.ViewProvider> providers;
            lock (s_providers)
                providers = s_providers.FindAll(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID);
            ECView view = new ECView();
            foreach (Bentley.EC.Plugin.ViewProvider provider in providers)
                provider.GetView(connection, view, navNode, requiredFields, extendedParameters);
            return view;
        }
    }

    public static class ViewServiceFactory
    {
        private static readonly ViewService s_service = new ViewService();

        public static ViewService GetService() => s_service;
    }

    public enum ECAlign { Left, Right, Center }

    /// <summary>How a field is shown: its name, label, the property accessor it reads, its type, size and attributes.</summary>
    public class FieldDisplayInfo
    {
        /// <summary>The custom attribute that holds a field's default value.</summary>
        public const string DEFAULT_VALUE = "DefaultValue";

        public FieldDisplayInfo()
        {
        }

        public FieldDisplayInfo(string name, string label, bool visible, bool readOnly, string propertyAccessor, string propertyAccessorSyntax, Type type)
        {
            Name = name;
            Label = label;
            Visible = visible;
            ReadOnly = readOnly;
            PropertyAccessor = propertyAccessor;
            PropertyAccessorSyntax = propertyAccessorSyntax;
            Type = type;
        }

        /// <summary>A field that shows the image its moniker names.</summary>
        public static FieldDisplayInfo CreateImageField(string name, string label = null, string imageMoniker = null)
        {
            FieldDisplayInfo field = new FieldDisplayInfo(name, label, true, true, null, null, typeof(System.Drawing.Image));
            field.CustomAttributes[PresentationConstants.FIELDATTRIBUTE_IMAGEMONIKER] = imageMoniker ?? name;
            return field;
        }

        public string Name { get; set; }
        public string Label { get; set; }
        public bool Visible { get; set; }
        public bool ReadOnly { get; set; }
        public Type Type { get; set; }
        public int Width { get; set; }
        public ECAlign Align { get; set; }
        public string PropertyAccessor { get; set; }
        public string PropertyAccessorSyntax { get; set; }
        public bool IsImageField => CustomAttributes.ContainsKey(PresentationConstants.FIELDATTRIBUTE_IMAGEMONIKER);
        public Hashtable CustomAttributes { get; } = new Hashtable();
        /// <summary>The field of each class, where the classes of a group show it from different properties.</summary>
        public Hashtable FieldDisplayInfoTable { get; } = new Hashtable();
    }

}

namespace Bentley.EC.Presentation.Content
{
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation.View;

    /// <summary>The events of the content service.</summary>
    public static class ContentEvent
    {
        public const string APPLICATION = "Bentley.EC.Presentation.Content.ContentEvent";
    }

    /// <summary>Maps an element of content to rows of a data set.</summary>
    public interface IElementToDatasetMapper
    {
        void AddElementToDataset(RepositoryConnection connection, ContentGroup contentGroup, object element, DataSet dataSet);
    }

    /// <summary>The content of a group, page by page, with the mapper (assembly and type name) that makes its rows.</summary>
    public class ContentProviderPageableContainer : PageableContainer<object>
    {
        public ContentProviderPageableContainer(ContentGroup contentGroup, RepositoryConnection connection, int count, int pageSize,
            IPageableContainerDataSupplier<object> supplier, string mapperAssemblyName, string mapperTypeName)
            : base(connection, count, pageSize, supplier)
        {
            ContentGroup = contentGroup;
            MapperAssemblyName = mapperAssemblyName;
            MapperTypeName = mapperTypeName;
        }

        public ContentGroup ContentGroup { get; }
        public string MapperAssemblyName { get; }
        public string MapperTypeName { get; }
    }

    /// <summary>The content service, routing to the content provider of a connection's plug-in.</summary>
    public class ContentService
    {
        private static readonly List<Bentley.EC.Plugin.ContentProvider> s_providers = new List<Bentley.EC.Plugin.ContentProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(Bentley.EC.Plugin.ContentProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        /// <summary>The content of a group of a node's view: the containers that the first provider of the connection's plug-in fills.</summary>
        public virtual IList<ContentProviderPageableContainer> GetContents(RepositoryConnection connection, ContentGroup contentGroup, NavNode navNode, int pageSize,
            IExtendedParameters extendedParameters)
        {
            Bentley.EC.Plugin.ContentProvider provider;
            lock (s_providers)
                provider = s_providers.Find(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID);
            if (provider == null)
                throw new InvalidOperationException("No content provider for " + connection.RepositoryIdentifier.ECPluginID);
            List<ContentProviderPageableContainer> containers = new List<ContentProviderPageableContainer>();
            provider.GetContents(connection, containers, contentGroup, navNode, pageSize, extendedParameters);
            return containers;
        }
    }

    public static class ContentServiceFactory
    {
        private static readonly ContentService s_service = new ContentService();

        public static ContentService GetService() => s_service;
    }

    public static class ContentServicePageableContainer
    {
        /// <summary>Adds a column for each field that the table does not have yet.</summary>
        public static void AddColumnsByFieldInfo(DataTable table, IEnumerable<FieldDisplayInfo> fields)
        {
            foreach (FieldDisplayInfo field in fields)
            {
                if (!table.Columns.Contains(field.Name))
                    table.Columns.Add(field.Name, typeof(object));
            }
        }
    }
}

namespace Bentley.EC.Plugin
{
    /// <summary>The base of a plug-in's navigation provider.</summary>
    public abstract class NavigationProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract PageableContainer<NavNode> GetRootNodes(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract PageableContainer<NavNode> GetChildren(RepositoryConnection connection, NavNode parent, int pageSize, IExtendedParameters extendedParameters);
        public abstract NavNode GetParent(RepositoryConnection connection, NavNode node, IExtendedParameters extendedParameters);
        public abstract NavNode GetNodeFromKey(RepositoryConnection connection, ECTypedKey key, IExtendedParameters extendedParameters);
        public abstract NavNode GetNodeFromKey(RepositoryConnection connection, NavNode parentNode, ECTypedKey key, IExtendedParameters extendedParameters);
        public abstract NavNode GetNodeByMoniker(RepositoryConnection connection, string moniker, IExtendedParameters extendedParameters);
        public abstract string GetMonikerByNode(RepositoryConnection connection, NavNode node, IExtendedParameters extendedParameters);
    }

    /// <summary>The base of a plug-in's image provider.</summary>
    public abstract class ImageProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters extendedParameters);
        public abstract ImageKey GetKeyFromClass(RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters extendedParameters);
    }

    /// <summary>The base of a plug-in's view provider: fills the view of a navigation node (null: the root).</summary>
    public abstract class ViewProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract void GetView(RepositoryConnection connection, ECView ecView, NavNode navNode, string[] requiredFields, IExtendedParameters extendedParameters);
    }

    /// <summary>The base of a plug-in's content provider.</summary>
    public abstract class ContentProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract int GetContents(RepositoryConnection connection, IList<ContentProviderPageableContainer> resultContainers,
            ContentGroup contentGroup, NavNode navNode, int pageSize, IExtendedParameters extendedParameters);
    }
}

namespace Bentley.EC.AbstractUI
{
    using Bentley.EC.Presentation.View;

    /// <summary>A field whose value is chosen among the instances a query finds (a relationship that the user changes).</summary>
    public static class RelationshipModifierField
    {
        public const string QueryAttribute = "RelationshipModifierQuery";
        public const string AllowNullAttribute = "RelationshipModifierAllowNull";

        public static void SetRelationshipModifierField(RepositoryConnection connection, FieldDisplayInfo field, ECQuery choices, bool allowNull)
        {
            field.CustomAttributes[QueryAttribute] = choices;
            field.CustomAttributes[AllowNullAttribute] = allowNull;
        }
    }

    /// <summary>An item that an abstract UI shows: a navigation node with its key.</summary>
    public class AUIDisplayItem
    {
        public AUIDisplayItem(Bentley.EC.Presentation.PresentationKey key)
        {
            Key = key;
        }

        public Bentley.EC.Presentation.PresentationKey Key { get; }
    }

    /// <summary>The display types of views, as the view providers name them.</summary>
    public static class PresentationViewTypes
    {
        public const string FlexibleList = Bentley.EC.Presentation.PresentationConstants.DISPLAYTYPE_FLEXIBLELIST;
        public const string PropertyPane = Bentley.EC.Presentation.PresentationConstants.DISPLAYTYPE_PROPERTYPANE;
    }
}
