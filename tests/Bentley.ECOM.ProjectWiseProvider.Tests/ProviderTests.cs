using System.Linq;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Xunit;

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    public class KeyTests
    {
        [Fact]
        public void SearchKey_EscapesAndParsesBack()
        {
            Dictionary<string, string> criteria = new Dictionary<string, string> { { "name", "a;b=c\\d" }, { "folder", "12" } };

            ECTypedKey key = Utility.CreateSearchKey(criteria);

            Assert.True(Utility.IsProjectWiseKey(key));
            Assert.Equal(criteria, Utility.ParseSearchCriteria(key.InstanceId));
        }

        [Fact]
        public void AttributeSheetKey_ParsesBackWithItsDocumentCode()
        {
            string key = DmsUtilities.CreateAttributeSheetKey(7, 42, 3, DocumentCodeMarker.OnlyDocCodeMarker);
            int folderId, documentId, attributeId;
            DocumentCodeMarker code;

            Assert.True(Utility.TryParseDocumentAttributeSheetKey(key, out folderId, out documentId, out attributeId, out code));
            Assert.Equal(new[] { 7, 42, 3 }, new[] { folderId, documentId, attributeId });
            Assert.Equal(DocumentCodeMarker.OnlyDocCodeMarker, code);
            Assert.False(Utility.TryParseDocumentAttributeSheetKey("7_42", out folderId, out documentId, out attributeId, out code));
        }
    }

    public class RepositoryProviderTests
    {
        /// <summary>A provider as a DMS plug-in derives it: opening a connection registers it with the base.</summary>
        internal class TestRepositoryProvider : PWRepositoryProvider
        {
            public override RepositoryConnection Open(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
            {
                RepositoryConnection connection = new RepositoryConnection(session, new RepositoryIdentifier(GetECPluginIdentifier(session).ECPluginID, location), connectionInfo);
                OnConnectionOpened(session, connection);
                return connection;
            }

            public override void Close(RepositoryConnection connection, IExtendedParameters extendedParameters) => OnConnectionClosed(connection);
            public override ConnectionFormatInfo GetConnectionFormat(ECSession session, bool includeValues, IExtendedParameters extendedParameters) => new ConnectionFormatInfo();
            public override RepositoryIdentifier GetIdentifier(ECSession session, string location, IExtendedParameters extendedParameters) => null;
            public override ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session, IExtendedParameters extendedParameters) => new List<RepositoryIdentifier>();
        }

        [Fact]
        public void Connections_AreKeptPerSession_AndClosedWhenTheSessionCloses()
        {
            TestRepositoryProvider provider = new TestRepositoryProvider();
            RepositoryConnectionService.RegisterProvider(provider);
            ECSession session = new ECSession();
            ECSession other = new ECSession();

            RepositoryConnection first = provider.Open(session, "server:ds1", new ConnectionInfo(), null);
            RepositoryConnection second = provider.Open(session, "server:ds2", new ConnectionInfo(), null);

            Assert.Equal(ConnectionState.Open, provider.GetState(first, null));
            Assert.Equal(2, provider.GetOpenConnections(session, null).Count);
            Assert.Single(provider.GetOpenConnections(session, second.RepositoryIdentifier, null));
            Assert.Null(provider.GetOpenConnections(other, null));

            int returnCode = 0;
            Assert.True(provider.EventCallback(SessionEvent.APPLICATION, SessionEvent.SESSIONCLOSING, new SessionClosingEvent(session), ref returnCode));

            Assert.Equal(ConnectionState.DoesNotExist, provider.GetState(first, null));
            Assert.Empty(provider.GetOpenConnections(session, null));
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using Bentley.EC.Persistence;
    using Bentley.EC.Persistence.Query;
    using Bentley.ECObjects.Instance;
    using Bentley.ECObjects.Schema;

    /// <summary>
    /// Plays the DMS persistence provider that the framework loads for the provider's plug-in id: one
    /// DMSDatasourceSettings row, and three documents for any document query (it reports a truncated count of 10).
    /// </summary>
    internal class TestDmsPersistenceProvider : PersistenceProvider
    {
        private static readonly object s_lock = new object();
        private static TestDmsPersistenceProvider s_instance;
        private readonly ECSchema m_schema = new ECSchema("Bentley_DMS", 1, 0);

        public static void EnsureLoaded()
        {
            lock (s_lock)
            {
                if (s_instance == null)
                {
                    s_instance = new TestDmsPersistenceProvider();
                    PersistenceService.RegisterProvider(s_instance);
                }
            }
        }

        private TestDmsPersistenceProvider()
        {
            ECClass settings = new ECClass("DMSDatasourceSettings");
            settings.Add(new ECProperty("DisplayComponents", Bentley.ECObjects.ECObjects.IntegerType));
            settings.Add(new ECProperty("AuditExport", Bentley.ECObjects.ECObjects.IntegerType));
            settings.Add(new ECProperty("DefaultPublisherServer", Bentley.ECObjects.ECObjects.StringType));
            m_schema.AddClass(settings);
            ECClass document = new ECClass("DMSDocument");
            document.Add(new ECProperty("Name", Bentley.ECObjects.ECObjects.StringType));
            m_schema.AddClass(document);
        }

        public static IECSchema DmsSchema => s_instance.m_schema;

        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) => new ECPluginIdentifier("Bentley.ECOM.ProjectWiseProvider", "test");
        public override string[] GetLocalSchemaNames(RepositoryConnection connection) => new[] { m_schema.FullName };
        public override IECSchema GetSchema(RepositoryConnection connection, string schemaFullName) => m_schema;

        public override QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            List<IECInstance> rows = new List<IECInstance>();
            IECClass searched = query.SearchClasses[0].Class;
            if (searched.Name == "DMSDatasourceSettings")
            {
                IECInstance row = searched.CreateInstance();
                row["DisplayComponents"].NativeValue = 1;
                row["AuditExport"].NativeValue = 0;
                row["DefaultPublisherServer"].StringValue = "publisher:8080";
                rows.Add(row);
            }
            else
            {
                for (int i = 1; i <= 3; i++)
                {
                    IECInstance row = searched.CreateInstance();
                    row.InstanceId = "1_" + i;
                    row["Name"].StringValue = "doc" + i;
                    rows.Add(row);
                }
                if (extendedParameters != null)
                    extendedParameters["TruncatedCount"] = 10;
            }
            return new QueryResults(connection, rows.Count, pageSize, new ForwardCursorDataSupplier<IECInstance>(rows));
        }
    }

    public class DatasourceSettingsTests
    {
        [Fact]
        public void DatasourceSettings_ReadFlagsAndTextFromTheDatasource()
        {
            TestDmsPersistenceProvider.EnsureLoaded();
            RepositoryConnection connection = new RepositoryConnection(new ECSession(),
                new RepositoryIdentifier("Bentley.ECOM.ProjectWiseProvider", "server:settings-test"), new ConnectionInfo());

            DatasourceSettings settings = DatasourceSettings.GetInstance(connection);

            Assert.True(settings.DisplayComponents);
            Assert.False(settings.AuditExport);
            Assert.Equal("publisher:8080", settings.DefaultPublisherServer);
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using Bentley.EC.Persistence.Query;
    using Bentley.EC.Presentation.Content;
    using Bentley.EC.Presentation.Navigation;

    public class ContentProviderTests
    {
        [Fact]
        public void GetContents_RunsTheGroupsQueries_AndHandsOnTheTruncatedCount()
        {
            TestDmsPersistenceProvider.EnsureLoaded();
            RepositoryProviderTests.TestRepositoryProvider repositories = new RepositoryProviderTests.TestRepositoryProvider();
            RepositoryConnectionService.RegisterProvider(repositories);
            RepositoryConnection connection = repositories.Open(new ECSession(), "server:content-test", new ConnectionInfo(), null);
            ContentGroup group = new ContentGroup { DisplayType = "Grid" };
            group.Queries.Add(QueryHelper.CreateQuery(TestDmsPersistenceProvider.DmsSchema, "DMSDocument"));
            List<ContentProviderPageableContainer> containers = new List<ContentProviderPageableContainer>();

            int count = new ProjectWiseContentProvider().GetContents(connection, containers, group, new NavNode("pwgui", "DMSFolder", "5"), 50, null);

            Assert.Equal(3, count);
            ContentProviderPageableContainer container = Assert.Single(containers);
            Assert.Equal(3, container.Count);
            Assert.Equal(typeof(PWElementToDatasetMapper).FullName, container.MapperTypeName);
            Assert.Equal(10, group.CustomAttributes["TruncatedCount"]);

            // a node of another provider gets no content
            Assert.Equal(0, new ProjectWiseContentProvider().GetContents(connection, new List<ContentProviderPageableContainer>(), group,
                new NavNode("other", "Folder", "5"), 50, null));
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using System.Data;
    using Bentley.EC.Presentation;
    using Bentley.EC.Presentation.Content;
    using Bentley.EC.Presentation.View;
    using Bentley.ECObjects.Instance;

    public class ElementToDatasetMapperTests
    {
        [Fact]
        public void AddElementToDataset_WritesARowOfTheGroupsFields()
        {
            TestDmsPersistenceProvider.EnsureLoaded();
            RepositoryConnection connection = new RepositoryConnection(new ECSession(),
                new RepositoryIdentifier("Bentley.ECOM.ProjectWiseProvider", "server:mapper-test"), new ConnectionInfo());
            ContentGroup group = new ContentGroup();
            group.FieldDisplayInfos.Add(new FieldDisplayInfo { Name = "ECSYSTEM_KEY" });
            group.FieldDisplayInfos.Add(new FieldDisplayInfo { Name = "Name", PropertyAccessor = "Name", PropertyAccessorSyntax = PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION });
            IECInstance document = TestDmsPersistenceProvider.DmsSchema["DMSDocument"].CreateInstance();
            document.InstanceId = "3_17";
            document["Name"].StringValue = "plan.dgn";
            DataSet dataSet = new DataSet();

            new PWElementToDatasetMapper().AddElementToDataset(connection, group, document, dataSet);

            DataRow row = Assert.Single(dataSet.Tables["PWQueryResults"].Rows.Cast<DataRow>());
            Assert.Equal("plan.dgn", row["Name"]);
            Assert.Equal("3_17", ((ECTypedKey)row["ECSYSTEM_KEY"]).InstanceId);
        }
    }
}
