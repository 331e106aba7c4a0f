// Example host of the DMS server extension (109) and its EC plug-ins: does the EC framework's host part, and sends the
// requests that an EC client sends through the framework's services. It loads the spatial extension (050), the in-DMS
// providers (032, with 049/056's provider bases) and the server extension (ExtensionDirectory.Load: every [ECExtension]
// provider and event hook), or with --client the server extension into the DMS server's host (LoadIntoServerHost) and
// the client plug-in (066), which reaches it through the remote proxies (066 holds a connection and a persistence
// provider: the persistence requests only); opens a connection on the data source that DMS_DATASOURCE names (as
// DMS_USER, default user, with DMS_PASSWORD), sends the request named on the command line and prints what the
// providers answer. Run with LD_LIBRARY_PATH=build/native (the DMS server API's stand-in) and MONO_IOMAP=all (the server
// extension finds its schema by a backslash path).
// Arguments: [--client] [--lock] one of
//   query <key> | children <folder> | picker <folder> | view <key> [<display type>] | image <type>://<id> |
//   spatial <document> | mapdef <folder> | moniker <key> | node <moniker> | retrieve <document> |
//   export <document> <directory> | checkin <document> | version <document> <label> | code <document> |
//   clearcode <document> | removefile <document> | password <old> <new> | insert <folder> <name> [<description>] |
//   update <key> <property>=<value>... | delete <key> | import <schema file>
// A key is a folder's id, a document's <folder id>_<document id> or <class>:<id> (an environment's: <environment>:<document>;
// a search's, a custom search's (of a folder's content) or an ODS node's: a node of the GUI's own);
// --lock checks the document out with the operation (retrieve, export, mapdef).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace ECHost
{
    static partial class Program
    {
        private static readonly string[] s_actions = { "query", "children", "picker", "view", "image", "spatial", "mapdef", "moniker", "node",
            "retrieve", "export", "checkin", "version", "code", "clearcode", "removefile", "password", "insert", "update", "delete", "import" };

        /// <summary>The requests of the navigation, view, image and spatial providers, which only the server's plug-ins have.</summary>
        private static readonly string[] s_navigation = { "children", "picker", "view", "image", "spatial", "mapdef", "moniker", "node" };

        static int Main(string[] args)
        {
            List<string> arguments = args.ToList();
            bool client = arguments.Remove("--client");
            bool obtainLock = arguments.Remove("--lock");
            string root = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
            if (arguments.Count < 2 || !s_actions.Contains(arguments[0]) || !Directory.Exists(root ?? ""))
            {
                Console.Error.WriteLine("usage: DMS_DATASOURCE=<folder> ECHost.exe [--client] [--lock] " + string.Join("|", s_actions) + " <folder, key, image key, moniker or file> [<more>]");
                return 2;
            }

            if (client && s_navigation.Contains(arguments[0]))
            {
                // the client plug-in holds a connection and a persistence provider only
                Console.Error.WriteLine("--client sends no " + arguments[0] + " request: it has no provider of " + string.Join(", ", s_navigation));
                return 2;
            }

            List<object> extensions = new List<object>();
            if (client)
            {
                ExtensionDirectory.LoadIntoServerHost(Assembly.Load("DMSServerExtension"));
                extensions.AddRange(ExtensionDirectory.Load(Assembly.Load("Bentley.CS.Client")));
            }
            else
            {
                foreach (string plugin in new[] { "DMSSpatialServerExtension", "Bentley.ECOM.ProjectWiseProvider.OnDms", "DMSServerExtension" })
                    extensions.AddRange(ExtensionDirectory.Load(Assembly.Load(plugin)));
            }
            Console.WriteLine("loaded " + string.Join(", ", extensions.Select(e => e.GetType().Name)));

            ECSession session = new ECSession();
            ConnectionInfo credentials = new ConnectionInfo();
            credentials.SetField("username", Environment.GetEnvironmentVariable("DMS_USER") ?? "user");
            credentials.SetField("password", Environment.GetEnvironmentVariable("DMS_PASSWORD") ?? "");
            string pluginId = extensions.OfType<RepositoryConnectionProvider>().First().GetECPluginIdentifier(session).ECPluginID;
            RepositoryConnection connection;
            try
            {
                connection = RepositoryConnectionServiceFactory.GetService().Open(session, pluginId, Path.GetFileName(Path.GetFullPath(root).TrimEnd('/')), credentials, null);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.Message);
                return 1;
            }
            try
            {
                IECSchema schema = PersistenceServiceFactory.GetService().LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
                switch (arguments[0])
                {
                    case "image":
                        return Image(connection, arguments[1]);
                    case "spatial":
                        return Spatial(connection, schema, arguments[1]);
                    case "node":
                        return Node(connection, arguments[1]);
                    case "password":
                        return Password(connection, schema, arguments);
                    case "insert":
                        return Insert(connection, schema, arguments);
                    case "import":
                        return Import(connection, arguments[1]);
                }
                ECTypedKey key = Key(schema, arguments[1]);
                if (arguments[0] == "query" || s_changes.Contains(arguments[0]))
                {
                    // what the persistence service finds under the key (a client's connection has no navigation)
                    IECInstance instance = Find(connection, key);
                    if (instance == null)
                    {
                        Console.Error.WriteLine("no " + (key.ClassName == "DMSFolder" ? "folder" : key.ClassName) + " " + key.InstanceId);
                        return 1;
                    }
                    if (arguments[0] == "query" && key.ClassName != "DMSFolder")
                    {
                        // an instance of another class: its properties
                        Print(instance);
                        return 0;
                    }
                    return arguments[0] == "query" ? Query(connection, schema, key.InstanceId) : Change(connection, instance, arguments, obtainLock);
                }
                // an environment's key names a document: the node of its attributes is the client's own, of the document's;
                // a class of neither schema whose views the plug-ins register is one of the GUI's own nodes (a search, a
                // custom search, an ODS component)
                bool environment = key.SchemaName != schema.Name && ClassOf(connection, key) != null;
                if (key.SchemaName != schema.Name && !environment && DMSServerExtension.DmsObjectClassFactory.GetInstance().GetRegisteredViewRetrieverClassFactory(key.ClassName) != null)
                    key = new ECTypedKey("pwgui", key.ClassName, key.InstanceId);
                // a custom search of a folder: the queries of its sub-folders and documents (as query sends them), which
                // the search's key hands to the view in its context; of a folder that is not there, refused as query refuses it
                IExtendedParameters context = ExtendedParameters.Create();
                if (key.ClassName == "DMSCustomSearch")
                {
                    if (Find(connection, Key(schema, key.InstanceId)) == null)
                    {
                        Console.Error.WriteLine("no folder " + key.InstanceId);
                        return 1;
                    }
                    key = Bentley.ECOM.ProjectWiseProvider.Utility.CreateCustomSearchKey(ChildQueries(schema, key.InstanceId), context);
                }
                NavNode node = key.SchemaName != schema.Name && key.TypeSystem != "pwgui" && !environment ? null
                    : NavigationServiceFactory.GetService().GetNodeFromKey(connection, null, environment ? Key(schema, key.InstanceId) : key, null);
                if (node != null && environment)
                    node = new NavNode(key) { Label = node.Label };
                if (node == null)
                {
                    Console.Error.WriteLine("no " + (key.ClassName == "DMSFolder" ? "folder" : key.ClassName) + " " + key.InstanceId);
                    return 1;
                }
                switch (arguments[0])
                {
                    case "view":
                        return View(connection, node, arguments.Count > 2 ? arguments[2] : null, context);
                    case "mapdef":
                        return MapDefinitionOf(connection, key.InstanceId, obtainLock);
                    case "moniker":
                        Console.WriteLine(node.Label + ": " + NavigationServiceFactory.GetService().GetMonikerByNode(connection, node, null));
                        return 0;
                }
                if (arguments[0] == "picker")
                {
                    // the folder picker asks for the folders only, with the counts that show which it can open
                    context["NonContainerNodesExclude"] = true;
                    context["ObjectClassInclude"] = new[] { "DMSFolder" };
                }
                else
                    context["ObjectClassInclude"] = new[] { "DMSFolder", "DMSDocument" };
                Console.WriteLine(node.Label + ":");
                foreach (NavNode child in NavigationServiceFactory.GetService().GetChildren(connection, node, 50, context))
                    Console.WriteLine("  " + child.Label + " (" + child.Key.ClassName + " " + child.Key.InstanceId + (child.HasChildren ? ", has children" : "") + ") " + child.CollapsedImageID);
                return 0;
            }
            catch (Exception e)
            {
                // a request that the providers refuse
                Console.Error.WriteLine(e.Message);
                return 1;
            }
            finally
            {
                RepositoryConnectionServiceFactory.GetService().Close(connection, null);
            }
        }

        /// <summary>The key an argument names: "Class:id" (a class of the DMS schema, else of the data source's own), else a folder id, or a document's "folder_document".</summary>
        static ECTypedKey Key(IECSchema schema, string argument)
        {
            int colon = argument.IndexOf(':');
            string className = colon > 0 ? argument.Substring(0, colon) : argument.Contains("_") ? "DMSDocument" : "DMSFolder";
            return new ECTypedKey("ECObjects", schema[className] != null ? schema.Name : "Bentley_DMS_Dynamic", className, argument.Substring(colon + 1));
        }

        /// <summary>The sub-folders and documents of a folder, with their properties: both queries sent at once.</summary>
        static int Query(RepositoryConnection connection, IECSchema schema, string folderId)
        {
            foreach (QueryResults results in PersistenceServiceFactory.GetService().ExecuteQueries(connection, ChildQueries(schema, folderId), -1, LoadModifiers.None, null))
                using (results)
                    foreach (IECInstance instance in results)
                        Print(instance);
            return 0;
        }

        /// <summary>The queries of a folder's sub-folders and of its documents, with all their properties.</summary>
        static List<ECQuery> ChildQueries(IECSchema schema, string folderId)
        {
            List<ECQuery> queries = new List<ECQuery>();
            foreach (string[] child in new[] { new[] { "DMSFolder", "FolderParent" }, new[] { "DMSDocument", "DocumentParent" } })
            {
                ECQuery query = QueryHelper.CreateQuery(schema, child[0]);
                query.SelectClause.SelectAllProperties = true;
                WhereCriteria folder = new WhereCriteria();
                folder.Add(new ECInstanceIdExpression(folderId));
                query.WhereClause.Add(new RelatedCriterion(new RelatedClassSpecifier(schema, null, child[1], RelatedInstanceDirection.Forward, "DMSFolder"), folder));
                queries.Add(query);
            }
            return queries;
        }

        /// <summary>An instance with the values it holds.</summary>
        static void Print(IECInstance instance)
        {
            Console.WriteLine(instance.ClassDefinition.Name + " " + instance.InstanceId + ": " + string.Join(", ", instance.ClassDefinition.Cast<IECProperty>()
                .Select(p => instance.GetPropertyValue(p.Name)).Where(v => v != null && !v.IsNull && !v.IsArray).Select(v => v.AccessString + "=" + v.StringValue)));
        }

        /// <summary>The class a key names, null where its schema has none.</summary>
        static IECClass ClassOf(RepositoryConnection connection, ECTypedKey key)
        {
            return PersistenceServiceFactory.GetService().LocateSchema(connection, key.SchemaName, 1, 0, SchemaMatchType.Exact)?[key.ClassName];
        }

        /// <summary>
        /// The instance of a key with all its properties, as the persistence service finds it; null where there is none (the
        /// template of a new instance that the provider answers for id -1, marked PWTemplateInstance, is none).
        /// </summary>
        static IECInstance Find(RepositoryConnection connection, ECTypedKey key)
        {
            IECClass ecClass = ClassOf(connection, key);
            if (ecClass == null)
                return null;
            ECQuery query = QueryHelper.CreateQuery(ecClass.Schema, key.ClassName);
            query.SelectClause.SelectAllProperties = true;
            query.WhereClause.Add(new ECInstanceIdExpression(key.InstanceId));
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, query, -1))
                return results.FirstOrDefault(i => i.InstanceId == key.InstanceId && !i.ExtendedData.GetValueAs<bool>("PWTemplateInstance", false));
        }

        /// <summary>
        /// The view of a node (of the display type given, else its own), and each content group's content in its visible
        /// columns, as the view's mappers make the rows.
        /// </summary>
        static int View(RepositoryConnection connection, NavNode node, string displayType, IExtendedParameters context)
        {
            if (displayType != null)
                context["DisplayType"] = displayType;
            ECView view = ViewServiceFactory.GetService().GetView(connection, node, null, context);
            Console.WriteLine(view.Label + " of " + node.Label);
            foreach (ContentGroup group in view.ContentGroups)
                Show(connection, node, group, "");
            return 0;
        }

        /// <summary>A content group: its columns in the order of their priority (highest first, as a grid shows them), its rows, then its inner groups.</summary>
        static void Show(RepositoryConnection connection, NavNode node, ContentGroup group, string indent)
        {
            FieldDisplayInfo[] columns = group.FieldDisplayInfos.Where(f => f.Visible).OrderByDescending(Priority).ToArray();
            Console.WriteLine(indent + (group.Label ?? group.Name) + ": " + string.Join(" | ", columns.Select(c => c.Label)));
            DataSet rows = new DataSet();
            foreach (ContentProviderPageableContainer container in ContentServiceFactory.GetService().GetContents(connection, group, node, 50, null))
            {
                IElementToDatasetMapper mapper = (IElementToDatasetMapper)Activator.CreateInstance(Type.GetType(container.MapperTypeName + ", " + container.MapperAssemblyName));
                foreach (object element in container)
                {
                    // a web browser's content is the address it shows
                    if (element is string)
                        Console.WriteLine(indent + "  " + element);
                    else
                        mapper.AddElementToDataset(connection, group, element, rows);
                }
            }
            foreach (DataTable table in rows.Tables)
                foreach (DataRow row in table.Rows)
                    Console.WriteLine(indent + "  " + string.Join(" | ", columns.Select(c => table.Columns.Contains(c.Name) ? row[c.Name] : "")));
            foreach (ContentGroup inner in group.ContentGroups)
                Show(connection, node, inner, indent + "  ");
        }

        /// <summary>A field's priority: its PropertyPriority attribute, 0 where it has none.</summary>
        static int Priority(FieldDisplayInfo field)
        {
            IECInstance priority = field.CustomAttributes["PropertyPriority"] as IECInstance;
            return priority == null ? 0 : priority["Priority"].IntValue;
        }

        /// <summary>The image of a key ("type://id") as the image providers answer it.</summary>
        static int Image(RepositoryConnection connection, string key)
        {
            int separator = key.IndexOf("://", StringComparison.Ordinal);
            ECImage image = separator < 0 ? null : ImageServiceFactory.GetService().GetImage(connection, new ImageKey(key.Substring(0, separator), key.Substring(separator + 3)));
            if (image == null || image.Image == null)
            {
                Console.Error.WriteLine("no image " + key);
                return 1;
            }
            Console.WriteLine(key + ": " + image.Image.Width + "x" + image.Image.Height + (image.IsDefault ? " default image " : " image of the data source ") + image.SuggestedFileName);
            return 0;
        }

        /// <summary>Where a document lies: the spatial location that the spatial extension retrieves.</summary>
        static int Spatial(RepositoryConnection connection, IECSchema schema, string documentKey)
        {
            IECInstance document = schema["DMSDocument"].CreateInstance();
            document.InstanceId = documentKey;
            BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>(true);
            controller.ExecutionResultAvailable += (s, e) =>
            {
                if (e.Result.Error != null)
                    Console.Error.WriteLine(e.Result.Error.Message);
            };
            using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { document })))
                PersistenceServiceFactory.GetService().ExecuteOperations(connection, container, null, new ECOperation[] { new RetrieveSpatialLocation() },
                    LoadModifiers.None, WriteModifiers.None, controller, null);
            SpatialLocation location;
            if (!SpatialLocationAccessor.TryGetFrom(document.ExtendedData, out location))
            {
                Console.Error.WriteLine("no spatial location of " + documentKey);
                return 1;
            }
            Console.WriteLine(documentKey + ": coordinate system " + location.srsGuid + ", geometry (WKB) " + BitConverter.ToString(location.WKB).Replace("-", ""));
            return 0;
        }

        /// <summary>
        /// A folder's map definition as the spatial provider loads it (its file retrieved through the map definition), with
        /// the symbology of the host's configuration (symbology.xml beside the host); with --lock its file is checked out.
        /// </summary>
        static int MapDefinitionOf(RepositoryConnection connection, string folderId, bool obtainLock)
        {
            MapDefinition map = new MapDefinition();
            map.Load(connection, folderId);
            if (!map.IsBasicSpatialMap)
            {
                Console.Error.WriteLine("no map definition of folder " + folderId);
                return 1;
            }
            XmlDocument configuration = new XmlDocument();
            configuration.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "symbology.xml"));
            map.AddSymbologies(configuration.DocumentElement);
            Console.WriteLine("map " + map.Document.DocumentElement.GetAttribute(MapDefinition.s_mapIDAttr) + " (version " + map.Version + "), coordinate system " + map.CoordinateSystem + ", " + map.LayerCount + " layers:");
            for (int i = 0; i < map.LayerCount; i++)
            {
                MapLayer layer = map.GetLayer(i);
                Console.WriteLine("  " + (layer.IsDPRLayer ? "DPR " + layer.DPRGuid : layer.IsPublisherLayer ? "publisher " + layer.DGNGuid + layer.DGNFileExt : "layer") + (layer.URL == null ? "" : " " + layer.URL));
            }
            foreach (XmlElement symbology in map.Document.SelectNodes(MapDefinition.s_mapDefNode + "/" + PWSpatialConstants.SPATIAL_SYMB_CONFIG_NODE + "/*"))
                Console.WriteLine("  symbology " + symbology.Name + " " + symbology.GetAttribute("name") + ": fill " + ((XmlElement)symbology.SelectSingleNode("fill")).GetAttribute("rgb")
                    + ", outline " + ((XmlElement)symbology.SelectSingleNode("outline")).GetAttribute("rgb") + " weight " + ((XmlElement)symbology.SelectSingleNode("outline")).GetAttribute("weight"));
            if (!obtainLock)
                return 0;
            IECSchema schema = PersistenceServiceFactory.GetService().LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
            ECQuery query = QueryHelper.CreateQuery(schema, PWSpatialConstants.CLASS_MAPDEFINITION);
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema, PWSpatialConstants.RELCLASS_FOLDERBACKGROUND, RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression(folderId));
            IECInstance definition;
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, query, -1))
                definition = results.First();
            if (!Execute(connection, definition, new ObtainLockOperation(), new RetrieveBackingFileOperation()))
                return 1;
            FileBackedDescriptor file = NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.GetFrom(definition.ExtendedData);
            Console.WriteLine("map " + definition.InstanceId + " checked out: " + Path.Combine(new FileResourceManager(connection).WorkingDirectory, file.RelativePath));
            return 0;
        }

        /// <summary>The node of a moniker, and its parent, as the navigation provider finds them.</summary>
        static int Node(RepositoryConnection connection, string moniker)
        {
            NavNode node = NavigationServiceFactory.GetService().GetNodeByMoniker(connection, moniker, null);
            if (node == null)
            {
                Console.Error.WriteLine("no node of " + moniker);
                return 1;
            }
            node.ExtendedDataValueSetter["LightWeightNodes"] = true;
            NavNode parent = NavigationServiceFactory.GetService().GetParent(connection, node, null);
            Console.WriteLine(node.Label + " (" + node.Key.ClassName + " " + node.Key.InstanceId + "), parent " + (parent == null ? "none" : parent.Label + " (" + parent.Key.ClassName + " " + parent.Key.InstanceId + ")"));
            return 0;
        }
    }
}
