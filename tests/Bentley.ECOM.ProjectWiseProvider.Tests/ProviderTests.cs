/*
 * Unit tests for the provider's helpers, each over a fresh DataSource where data is needed. Search
 * and attribute sheet keys must survive a round trip through their string form. The repository
 * provider must track connections per session and drop them when that session's closing event
 * arrives. Datasource settings must come from the data source, the content provider must run a
 * group's queries, cap the rows and record the full count, and the mapper must write one row of a
 * group's fields. The assembly attribute keeps xUnit from running these tests in parallel.
 */
using System.Linq;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using DMSServerExtension.Tests;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    public class KeyTests
    {
        [Fact]
        public void SearchKey_EscapesAndParsesBack()
        {
            // The name value holds ';', '=' and a backslash, characters the key's text has to
            // escape; the round trip must return an equal dictionary.
            Dictionary<string, string> criteria = new Dictionary<string, string> { { "name", "a;b=c\\d" }, { "folder", "12" } };

            ECTypedKey key = Utility.CreateSearchKey(criteria);

            Assert.True(Utility.IsProjectWiseKey(key));
            Assert.Equal(criteria, Utility.ParseSearchCriteria(key.InstanceId));
        }

        [Fact]
        public void AttributeSheetKey_ParsesBackWithItsDocumentCode()
        {
            // Folder 7, document 42 and attribute 3, together with a document code marker, go into
            // one string and must come back field for field.
            string key = DmsUtilities.CreateAttributeSheetKey(7, 42, 3, DocumentCodeMarker.OnlyDocCodeMarker);
            int folderId, documentId, attributeId;
            DocumentCodeMarker code;

            Assert.True(Utility.TryParseDocumentAttributeSheetKey(key, out folderId, out documentId, out attributeId, out code));
            Assert.Equal(new[] { 7, 42, 3 }, new[] { folderId, documentId, attributeId });
            Assert.Equal(DocumentCodeMarker.OnlyDocCodeMarker, code);
            // A two-part key is not an attribute sheet key, so the parse returns false.
            Assert.False(Utility.TryParseDocumentAttributeSheetKey("7_42", out folderId, out documentId, out attributeId, out code));
        }
    }

    public class RepositoryProviderTests
    {
        [Fact]
        public void Connections_AreKeptPerSession_AndClosedWhenTheSessionCloses()
        {
            using (DataSource ds = new DataSource())
            {
                // A single provider opens two connections to the same data source, "ds", in one
                // session, and the second session opens none.
                DMSServerExtension.DMSRepositoryProviderInt provider = new DMSServerExtension.DMSRepositoryProviderInt();
                ECSession session = new ECSession();
                ECSession other = new ECSession();

                RepositoryConnection first = provider.Open(session, "ds", new ConnectionInfo(), null);
                RepositoryConnection second = provider.Open(session, "ds", new ConnectionInfo(), null);

                Assert.Equal(ConnectionState.Open, provider.GetState(first, null));
                Assert.Equal(2, provider.GetOpenConnections(session, null).Count);
                // Filtering by the repository identifier still finds both connections, since both
                // name the same source.
                Assert.Equal(2, provider.GetOpenConnections(session, second.RepositoryIdentifier, null).Count);
                // A session that has opened no connection gets null, not an empty list.
                Assert.Null(provider.GetOpenConnections(other, null));

                int returnCode = 0;
                // The closing event is delivered as an application event; the callback answers
                // true, and afterwards the session has no open connection.
                Assert.True(provider.EventCallback(SessionEvent.APPLICATION, SessionEvent.SESSIONCLOSING, new SessionClosingEvent(session), ref returnCode));

                Assert.Equal(ConnectionState.DoesNotExist, provider.GetState(first, null));
                // After the close, the session's list is empty rather than null, unlike the
                // untouched session above.
                Assert.Empty(provider.GetOpenConnections(session, null));
            }
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using Bentley.EC.Persistence;
    using Bentley.EC.Persistence.Query;
    using Bentley.ECObjects.Instance;
    using Bentley.ECObjects.Schema;

    public class DatasourceSettingsTests
    {
        [Fact]
        public void DatasourceSettings_ReadFlagsAndTextFromTheDatasource()
        {
            using (DataSource ds = new DataSource())
            {
                // The settings are read through the connection, and the fixture turns components
                // on, turns audit export off and sets a publisher server text.
                DatasourceSettings settings = DatasourceSettings.GetInstance(ds.Connection);

                Assert.True(settings.DisplayComponents);
                Assert.False(settings.AuditExport);
                Assert.Equal("publisher:8080", settings.DefaultPublisherServer);
            }
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using Bentley.EC.Persistence.Query;
    using Bentley.EC.Presentation.Content;
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation.View;
    using Bentley.ECObjects.Instance;
    using DMSServerExtension.Tests;

    public class ContentProviderTests
    {
        [Fact]
        public void GetContents_RunsTheGroupsQueries_AndHandsOnTheTruncatedCount()
        {
            using (DataSource ds = new DataSource())
            {
                ContentGroup group = new ContentGroup { DisplayType = "Grid" };
                ECQuery documents = QueryHelper.CreateQuery(ds.Schema, "DMSDocument");
                // Selects the documents whose DocumentParent relation leads to folder 1: Road and
                // Site, two in all.
                ECQueryHelper.WhereRelatedExpressions(documents.WhereClause, ds.Schema, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression("1"));
                // Capping the query at one row is what makes the result truncated.
                documents.MaxResults = 1;
                group.Queries.Add(documents);
                List<ContentProviderPageableContainer> containers = new List<ContentProviderPageableContainer>();

                // The node's schema, pwgui, is one this provider answers; GetContents fills the
                // list it is given and returns a count.
                int count = new ProjectWiseContentProvider().GetContents(ds.Connection, containers, group, new NavNode("pwgui", "DMSFolder", "1"), 50, null);

                // The count and the container both hold the one row the cap lets through, while
                // the group's TruncatedCount attribute gets 2, the number the query matches
                // without the cap. The container names PWElementToDatasetMapper, the type that the
                // view tests instantiate to turn elements into rows.
                Assert.Equal(1, count);
                ContentProviderPageableContainer container = Assert.Single(containers);
                Assert.Equal(1, container.Count);
                Assert.Equal(typeof(PWElementToDatasetMapper).FullName, container.MapperTypeName);
                Assert.Equal(2, group.CustomAttributes["TruncatedCount"]);

                // a node of another provider gets no content
                Assert.Equal(0, new ProjectWiseContentProvider().GetContents(ds.Connection, new List<ContentProviderPageableContainer>(), group,
                    new NavNode("other", "Folder", "1"), 50, null));
            }
        }
    }
}

namespace Bentley.ECOM.ProjectWiseProvider.Tests
{
    using System.Data;
    using DMSServerExtension.Tests;
    using Bentley.EC.Presentation;
    using Bentley.EC.Presentation.Content;
    using Bentley.EC.Presentation.View;
    using Bentley.ECObjects.Instance;

    public class ElementToDatasetMapperTests
    {
        [Fact]
        public void AddElementToDataset_WritesARowOfTheGroupsFields()
        {
            using (DataSource ds = new DataSource())
            {
            RepositoryConnection connection = ds.Connection;
            ContentGroup group = new ContentGroup();
            // ECSYSTEM_KEY has no accessor; the mapper fills it with the instance's typed key,
            // which is checked below.
            group.FieldDisplayInfos.Add(new FieldDisplayInfo { Name = "ECSYSTEM_KEY" });
            // Name is read from the instance through an EC expression that names the property.
            group.FieldDisplayInfos.Add(new FieldDisplayInfo { Name = "Name", PropertyAccessor = "Name", PropertyAccessorSyntax = PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION });
            IECInstance document = ds.Schema["DMSDocument"].CreateInstance();
            document.InstanceId = "3_17";
            document["Name"].StringValue = "plan.dgn";
            DataSet dataSet = new DataSet();

            // The mapper creates the PWQueryResults table in the empty DataSet and adds one row
            // for the document.
            new PWElementToDatasetMapper().AddElementToDataset(connection, group, document, dataSet);

            DataRow row = Assert.Single(dataSet.Tables["PWQueryResults"].Rows.Cast<DataRow>());
            Assert.Equal("plan.dgn", row["Name"]);
            Assert.Equal("3_17", ((ECTypedKey)row["ECSYSTEM_KEY"]).InstanceId);
            }
        }
    }
}
