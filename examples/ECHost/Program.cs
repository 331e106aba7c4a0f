// Example host of the DMS server extension (109) and its EC plug-ins: does the EC framework's host part. It loads the
// spatial extension (050), the in-DMS providers (032, with 049/056's provider bases) and the server extension
// (ExtensionDirectory.Load: every [ECExtension] provider and event hook), or with --client the server extension into
// the DMS server's host (LoadIntoServerHost) and the client plug-in (066), which reaches it through the remote proxies
// (066 holds a connection and a persistence provider: query only);
// opens a connection on the data source that DMS_DATASOURCE names (as DMS_USER, default user), runs the request named
// on the command line and prints what the providers answer. Run with LD_LIBRARY_PATH=build/native (the DMS server
// API's stand-in) and MONO_IOMAP=all (the server extension finds its schema by a backslash path).
// Arguments: [--client] query <folder id> | children <folder id> | picker <folder id> | view <folder id> |
//            image <type>://<id> | spatial <document key (folder id_document id)>
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace ECHost
{
    static class Program
    {
        private static readonly string[] s_actions = { "query", "children", "picker", "view", "image", "spatial" };

        static int Main(string[] args)
        {
            List<string> arguments = args.ToList();
            bool client = arguments.Remove("--client");
            string root = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
            if (arguments.Count != 2 || !s_actions.Contains(arguments[0]) || !Directory.Exists(root ?? ""))
            {
                Console.Error.WriteLine("usage: DMS_DATASOURCE=<folder> ECHost.exe [--client] " + string.Join("|", s_actions) + " <folder id, image key or document key>");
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
            string pluginId = extensions.OfType<RepositoryConnectionProvider>().First().GetECPluginIdentifier(session).ECPluginID;
            RepositoryConnection connection = RepositoryConnectionServiceFactory.GetService().Open(session, pluginId,
                Path.GetFileName(Path.GetFullPath(root).TrimEnd('/')), credentials, null);
            try
            {
                IECSchema schema = PersistenceServiceFactory.GetService().LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
                switch (arguments[0])
                {
                    case "query":
                        return Query(connection, schema, arguments[1]);
                    case "image":
                        return Image(connection, arguments[1]);
                    case "spatial":
                        return Spatial(connection, schema, arguments[1]);
                }
                NavNode folder = NavigationServiceFactory.GetService().GetNodeFromKey(connection, null, new ECTypedKey("ECObjects", "Bentley_DMS", "DMSFolder", arguments[1]), null);
                if (folder == null)
                {
                    Console.Error.WriteLine("no folder " + arguments[1]);
                    return 1;
                }
                if (arguments[0] == "view")
                    return View(connection, folder);
                IExtendedParameters context = ExtendedParameters.Create();
                if (arguments[0] == "picker")
                {
                    // the folder picker asks for the folders only, with the counts that show which it can open
                    context["NonContainerNodesExclude"] = true;
                    context["ObjectClassInclude"] = new[] { "DMSFolder" };
                }
                else
                    context["ObjectClassInclude"] = new[] { "DMSFolder", "DMSDocument" };
                Console.WriteLine(folder.Label + ":");
                foreach (NavNode child in NavigationServiceFactory.GetService().GetChildren(connection, folder, 50, context))
                    Console.WriteLine("  " + child.Label + " (" + child.Key.ClassName + " " + child.Key.InstanceId + (child.HasChildren ? ", has children" : "") + ") " + child.CollapsedImageID);
                return 0;
            }
            finally
            {
                RepositoryConnectionServiceFactory.GetService().Close(connection, null);
            }
        }

        /// <summary>The sub-folders and documents of a folder, with their properties.</summary>
        static int Query(RepositoryConnection connection, IECSchema schema, string folderId)
        {
            foreach (string[] child in new[] { new[] { "DMSFolder", "FolderParent" }, new[] { "DMSDocument", "DocumentParent" } })
            {
                ECQuery query = QueryHelper.CreateQuery(schema, child[0]);
                query.SelectClause.SelectAllProperties = true;
                WhereCriteria folder = new WhereCriteria();
                folder.Add(new ECInstanceIdExpression(folderId));
                query.WhereClause.Add(new RelatedCriterion(new RelatedClassSpecifier(schema, null, child[1], RelatedInstanceDirection.Forward, "DMSFolder"), folder));
                using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, query, -1))
                {
                    foreach (IECInstance instance in results)
                        Console.WriteLine(child[0] + " " + instance.InstanceId + ": " + string.Join(", ", instance.ClassDefinition.Cast<IECProperty>()
                            .Select(p => instance.GetPropertyValue(p.Name)).Where(v => v != null && !v.IsNull && !v.IsArray).Select(v => v.AccessString + "=" + v.StringValue)));
                }
            }
            return 0;
        }

        /// <summary>The view of a folder, and its content in the view's visible columns, as the view's mappers make the rows.</summary>
        static int View(RepositoryConnection connection, NavNode folder)
        {
            ECView view = ViewServiceFactory.GetService().GetView(connection, folder, null, null);
            Console.WriteLine(view.Label + " of " + folder.Label);
            foreach (ContentGroup group in view.ContentGroups)
            {
                FieldDisplayInfo[] columns = group.FieldDisplayInfos.Where(f => f.Visible).ToArray();
                Console.WriteLine(group.Label + ": " + string.Join(" | ", columns.Select(c => c.Label)));
                DataSet rows = new DataSet();
                foreach (ContentProviderPageableContainer container in ContentServiceFactory.GetService().GetContents(connection, group, folder, 50, null))
                {
                    IElementToDatasetMapper mapper = (IElementToDatasetMapper)Activator.CreateInstance(Type.GetType(container.MapperTypeName + ", " + container.MapperAssemblyName));
                    foreach (object element in container)
                        mapper.AddElementToDataset(connection, group, element, rows);
                }
                foreach (DataTable table in rows.Tables)
                    foreach (DataRow row in table.Rows)
                        Console.WriteLine("  " + string.Join(" | ", columns.Select(c => table.Columns.Contains(c.Name) ? row[c.Name] : "")));
            }
            return 0;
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
    }
}
