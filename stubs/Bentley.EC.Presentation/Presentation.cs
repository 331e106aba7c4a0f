// Stand-in for the maker's EC presentation services (not served): navigation nodes, image keys and images, content
// groups and their field display info, and the plug-in bases (Bentley.EC.Plugin) whose providers the framework loads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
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
    }
}

namespace Bentley.EC.Presentation.Navigation
{
    /// <summary>A node of the navigation tree: the key of what it shows, its label and images.</summary>
    public class NavNode
    {
        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();

        public NavNode(ECTypedKey key)
        {
            Key = key;
        }

        public NavNode(string typeSystem, string schemaName, string className, string instanceId)
            : this(new ECTypedKey(typeSystem, schemaName, className, instanceId))
        {
        }

        public NavNode(string typeSystem, string className, string instanceId)
            : this(new ECTypedKey(typeSystem, null, className, instanceId))
        {
        }

        public ECTypedKey Key { get; }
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

        /// <summary>The image of the first provider of the connection's plug-in that has it, else null.</summary>
        public virtual ECImage GetImage(RepositoryConnection connection, ImageKey key)
        {
            List<Bentley.EC.Plugin.ImageProvider> providers;
            lock (s_providers)
                providers = s_providers.FindAll(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID);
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
        public string DisplayType { get; set; }
        public List<ECQuery> Queries { get; } = new List<ECQuery>();
        public List<FieldDisplayInfo> FieldDisplayInfos { get; } = new List<FieldDisplayInfo>();
        public Hashtable CustomAttributes { get; } = new Hashtable();
    }

    /// <summary>A view of an instance: its id, label, description and the content groups it shows.</summary>
    public class ECView
    {
        public string Id { get; set; }
        public string Label { get; set; }
        public string Description { get; set; }
        public List<ContentGroup> ContentGroups { get; } = new List<ContentGroup>();
    }

    /// <summary>How a field is shown: its name, the property accessor it reads and its attributes.</summary>
    public class FieldDisplayInfo
    {
        public string Name { get; set; }
        public string PropertyAccessor { get; set; }
        public string PropertyAccessorSyntax { get; set; }
        public Hashtable CustomAttributes { get; } = new Hashtable();
        public Dictionary<string, FieldDisplayInfo> FieldDisplayInfoTable { get; } = new Dictionary<string, FieldDisplayInfo>();
    }

}

namespace Bentley.EC.Presentation.Content
{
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
