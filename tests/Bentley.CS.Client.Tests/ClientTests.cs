/*
 * Gives each test its own copy of the test data source and a client connection on it. Client
 * copies the datasource folder beside the test assembly into a temporary folder and points
 * DMS_DATASOURCE at the copy. It then loads both extensions and opens the connection. Documents
 * queries a folder's documents through that connection, and Dispose deletes the copy so a
 * committed change does not reach the next test.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.CS.Shared;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Xunit;

namespace Bentley.CS.Client.Tests
{
    /// <summary>
    /// The client plug-in on a copy of the test data source: the DMS server's EC host has loaded the server extension,
    /// the client's EC host the client plug-in, whose providers reach the server's through the remote proxies.
    /// </summary>
    public class ClientTests
    {
        [Fact]
        public void TheClientsConnection_QueriesTheServersDocuments()
        {
            // File names are sorted before comparing, so the query's result order does not matter.
            using (Client client = new Client())
                Assert.Equal(new[] { "road.dgn", "site.dgn" }, client.Documents("1").Select(d => d.GetAsString("FileName")).OrderBy(n => n));
        }

        [Fact]
        public void AChangeSetCommittedThroughTheClient_IsReadBack()
        {
            using (Client client = new Client())
            {
                IECInstance site = client.Documents("1").Single(d => d.InstanceId == "1_1");
                site.SetAsString("Description", "Site layout, revised");
                ChangeSet changes = new ChangeSet();
                // Marking the instance Modified has the commit treat it as an update of an
                // existing instance.
                changes.Add(site, ChangeSetElementState.Modified);

                PersistenceServiceFactory.GetService().CommitChangeSet(client.Connection, changes, null, WriteModifiers.None, null, null, new BatchExecutionController<IECInstance>(true), null);

                // The description is read through a new query, not from the edited instance.
                Assert.Equal("Site layout, revised", client.Documents("1").Single(d => d.InstanceId == "1_1").GetAsString("Description"));
            }
        }

        /// <summary>A copy of the test data source, with the client's connection open on it.</summary>
        private sealed class Client : IDisposable
        {
            /// <summary>
            /// A new GUID per Client keeps the copies of different tests apart.
            /// </summary>
            private readonly string m_home = Path.Combine(Path.GetTempPath(), "dmsclient-" + Guid.NewGuid().ToString("N"));

            public Client()
            {
                string source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource");
                string root = Path.Combine(m_home, "ds");
                foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
                {
                    // Strips the source folder and its separator: with source /x/datasource, the
                    // file /x/datasource/a/b.dgn gives a/b.dgn under root.
                    string target = Path.Combine(root, file.Substring(source.Length + 1));
                    // File.Copy does not create folders, so each file's parent folder is created
                    // first.
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    File.Copy(file, target);
                }
                // The variable is process-wide; each Client sets it to its own copy before the
                // connection is opened.
                Environment.SetEnvironmentVariable("DMS_DATASOURCE", root);
                ExtensionDirectory.LoadIntoServerHost(typeof(DMSServerExtension.DMSPersistenceProvider).Assembly);
                ExtensionDirectory.Load(typeof(PersistenceProvider).Assembly);
                ConnectionInfo info = new ConnectionInfo();
                info.SetField("username", "user");
                Connection = RepositoryConnectionServiceFactory.GetService().Open(new ECSession(), Constants.PLUGIN_ID, "ds", info, null);
                // Checking the state here makes a failed open show during setup rather than in a
                // later query.
                Assert.Equal(ConnectionState.Open, RepositoryConnectionServiceFactory.GetService().GetState(Connection, null));
            }

            public RepositoryConnection Connection { get; }

            /// <summary>The documents of a folder with all their properties, as the client queries them.</summary>
            public IECInstance[] Documents(string folderId)
            {
                PersistenceService service = PersistenceServiceFactory.GetService();
                IECSchema schema = service.LocateSchema(Connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
                ECQuery query = QueryHelper.CreateQuery(schema, "DMSDocument");
                query.SelectClause.SelectAllProperties = true;
                // Keeps only documents related forward through DocumentParent to the DMSFolder
                // with the given id.
                ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression(folderId));
                // ToArray reads every result before the using block disposes them.
                using (QueryResults results = service.ExecuteQuery(Connection, query, -1))
                    return results.ToArray();
            }

            public void Dispose()
            {
                Directory.Delete(m_home, true);
            }
        }
    }
}
