/*
 * Drives the EC host's navigation, view, content and image services against a DataSource built
 * over the PWNavigationProviderOnDms assembly, and checks labels, ids and row values that come
 * from that source's fixture data. Each test opens its own DataSource in a using block and passes
 * its Connection to a service taken from a factory, so no state carries over between tests. Folder
 * and Node build nodes from typed keys. Rows asks the content service for a group's content and
 * runs each container's named mapper into one DataSet, and Names and Groups build on it to flatten
 * a whole view. The assembly attribute makes xUnit run these tests one at a time.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using DMSServerExtension.Tests;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.ECOM.ProjectWiseProvider.OnDms.Tests
{
    /// <summary>
    /// Navigation, views, their content and images through the services, as the EC host routes them to the in-DMS
    /// providers that it loads: the navigation provider, whose folder enumeration reads the DMS server API and whose
    /// queries go to the server extension; the view, content and image providers.
    /// </summary>
    public class NavigationTests
    {
        /// <summary>
        /// Wraps a DMSFolder key of the Bentley_DMS schema in a node; the id string is passed
        /// through unchecked, so "0" and "-1" reach the provider exactly as given.
        /// </summary>
        private static NavNode Folder(string id) => new NavNode(new ECTypedKey("ECObjects", "Bentley_DMS", "DMSFolder", id));

        [Fact]
        public void AFolder_HasItsSubfolders_AndWithDocumentsAsked_ItsDocuments()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                NavigationService navigation = NavigationServiceFactory.GetService();

                // With no extended parameters only subfolders come back: folder 1 has exactly one,
                // Details, whose instance id is 2.
                NavNode details = Assert.Single(navigation.GetChildren(ds.Connection, Folder("1"), 50, null));
                Assert.Equal("2", details.Key.InstanceId);
                Assert.Equal("Details", details.Label);

                IExtendedParameters withDocuments = ExtendedParameters.Create();
                // Including both classes adds the folder's documents, Road and Site, to its
                // subfolder.
                withDocuments["ObjectClassInclude"] = new[] { "DMSFolder", "DMSDocument" };
                NavNode[] children = navigation.GetChildren(ds.Connection, Folder("1"), 50, withDocuments).ToArray();
                // The labels are sorted before the comparison because the provider's order is not
                // part of what is checked.
                Assert.Equal(new[] { "Details", "Road", "Site" }, children.Select(c => c.Label).OrderBy(l => l));
                // The Site document's id, 1_1, is the one the later document tests use to build
                // their nodes.
                Assert.Equal("1_1", children.Single(c => c.Label == "Site").Key.InstanceId);
            }
        }

        [Fact]
        public void TheFolderPicker_ListsAFoldersSubfolders_AndOfAFolderWithoutAnyNone()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                IExtendedParameters picker = ExtendedParameters.Create();
                // Together these two settings ask for folders only, as a folder picker lists them.
                picker["NonContainerNodesExclude"] = true;
                picker["ObjectClassInclude"] = new[] { "DMSFolder" };
                NavigationService navigation = NavigationServiceFactory.GetService();

                NavNode details = Assert.Single(navigation.GetChildren(ds.Connection, Folder("1"), 50, picker));
                Assert.Equal("2", details.Key.InstanceId);
                Assert.Equal("Details", details.Label);
                // Folder 2 has no subfolders, and the answer is an empty sequence rather than
                // null.
                Assert.Empty(navigation.GetChildren(ds.Connection, Folder("2"), 50, picker));
            }
        }

        [Fact]
        public void AFolderView_ListsItsDocuments_InTheColumnsOfTheFolderView_LabelledAsItSays()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                ECView view = ViewServiceFactory.GetService().GetView(ds.Connection, Folder("1"), null, null);

                ContentGroup list = Assert.Single(view.ContentGroups);
                // The group records which stored view it was built from, here the one with id 10.
                Assert.Equal("10", list.CustomAttributes["PWViewInstanceId"]);
                // Only visible fields are compared, so hidden fields in the view do not change the
                // column list.
                FieldDisplayInfo[] columns = list.FieldDisplayInfos.Where(f => f.Visible).ToArray();
                Assert.Equal(new[] { "Name", "Description", "Version" }, columns.Select(f => f.Label));
                // Each cell is looked up by the field's Name and joined with '|' in column order.
                // Details is the subfolder and has no version, so its row ends in an empty cell.
                // The rows are sorted because their order is not asserted.
                Assert.Equal(new[] { "Details|Detail drawings|", "Road|Road layout|A", "Site|Site layout|A" },
                    Rows(ds, list, Folder("1")).Select(r => string.Join("|", columns.Select(c => r[c.Name]))).OrderBy(r => r));
            }
        }

        [Fact]
        public void AViewsColumns_TakeThePriorityOfTheirOrder_NotOfTheirRows()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                // Folder 3 has its own view, with a single content group.
                ContentGroup list = Assert.Single(ViewServiceFactory.GetService().GetView(ds.Connection, Folder("3"), null, null).ContentGroups);

                // Sorting the visible fields by the Priority value in each one's PropertyPriority
                // attribute, highest first, must reproduce the columns' own order, FileName before
                // Version. The cast assumes that every visible field carries this attribute.
                Assert.Equal(new[] { "FileName", "Version" }, list.FieldDisplayInfos.Where(f => f.Visible)
                    .OrderByDescending(f => ((IECInstance)f.CustomAttributes["PropertyPriority"])["Priority"].IntValue).Select(f => f.Label));
            }
        }

        [Fact]
        public void TheViewsOfADocument_ASavedQuery_AndAnEnvironment_ShowTheirContent()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                // 1_1 is the Site document found under folder 1 in the first test.
                NavNode site = Node("Bentley_DMS", "DMSDocument", "1_1");
                // Groups flattens nested groups, so the general properties group is found by name
                // at any depth.
                ContentGroup general = Groups(ViewServiceFactory.GetService().GetView(ds.Connection, site, null, null).ContentGroups).Single(g => g.Name == "DocumentGeneralProperties");
                DataRow properties = Assert.Single(Rows(ds, general, site));
                // FolderDescription, "Site plans", differs from the document's own description,
                // "Site layout", shown in the folder view.
                Assert.Equal(new object[] { "Site", "site.dgn", "Site plans" }, new[] { properties["Name"], properties["FileName"], properties["FolderDescription"] });

                // Saved query 1 returns a single document, Road.
                NavNode query = Node("Bentley_DMS", "DMSSavedQuery", "1");
                ContentGroup results = Assert.Single(ViewServiceFactory.GetService().GetView(ds.Connection, query, null, null).ContentGroups);
                Assert.Equal("Road", Assert.Single(Rows(ds, results, query))["Name"]);

                // A node of the Bentley_DMS_Dynamic schema carrying the document's id opens Site's
                // Drawings attributes; the single row has the title "Site plan".
                NavNode drawings = Node("Bentley_DMS_Dynamic", "Drawings", "1_1");
                ContentGroup attributes = Assert.Single(ViewServiceFactory.GetService().GetView(ds.Connection, drawings, null, null).ContentGroups);
                Assert.Equal("Site plan", Assert.Single(Rows(ds, attributes, drawings))["Title"]);
            }
        }

        [Fact]
        public void TheViewsOfASearch_ACustomSearch_ACustomFolder_AndAComponent_ShowTheirContent_AndACustomFolderThatIsNotThereHasNoNode()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                NavigationService navigation = NavigationServiceFactory.GetService();
                // The criteria map a class-qualified property to a wildcard pattern, and of the
                // two documents only Road matches "R*".
                NavNode search = navigation.GetNodeFromKey(ds.Connection, null, Utility.CreateSearchKey(new Dictionary<string, string> { { "DMSDocument#Name", "R*" } }), null);
                Assert.Equal(new[] { "Road" }, Names(ds, search, null));

                IExtendedParameters context = ExtendedParameters.Create();
                // The query selects documents whose DocumentParent relation leads forward to
                // folder 1, which gives the same pair, Road and Site.
                ECQuery plans = QueryHelper.CreateQuery(ds.Schema, "DMSDocument");
                ECQueryHelper.WhereRelatedExpressions(plans.WhereClause, ds.Schema, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression("1"));
                // The same context object goes into the key and into the view request made in
                // Names.
                NavNode custom = navigation.GetNodeFromKey(ds.Connection, null, Utility.CreateCustomSearchKey(new[] { plans }, context), null);
                Assert.Equal(new[] { "Road", "Site" }, Names(ds, custom, context).OrderBy(n => n));

                // Custom folder P_1 is labelled "Road works", and its view lists three rows,
                // compared after sorting.
                NavNode works = navigation.GetNodeFromKey(ds.Connection, null, Node("Bentley_DMS", "DMSCustomFolder", "P_1").Key, null);
                Assert.Equal("Road works", works.Label);
                Assert.Equal(new[] { "Details", "Project site", "Road" }, Names(ds, works, null).OrderBy(n => n));
                // An id with no custom folder behind it yields null rather than an exception.
                Assert.Null(navigation.GetNodeFromKey(ds.Connection, null, Node("Bentley_DMS", "DMSCustomFolder", "P_9").Key, null));

                // the pump, and the road drawing that holds it (linked, and related by its document)
                NavNode pump = navigation.GetNodeFromKey(ds.Connection, null, new ECTypedKey("pwgui", "ODSComponent", "4/1/1/1/1/0/0"), null);
                // Names keeps group order, so the component's own row, P1, comes first, followed
                // by Road once for each of the two relations.
                Assert.Equal(new[] { "P1", "Road", "Road" }, Names(ds, pump, null));
            }
        }

        [Fact]
        public void ADocumentsMoniker_FindsItsNode_AndTheNodesParent_AndOfAnotherDataSourceNone()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                NavigationService navigation = NavigationServiceFactory.GetService();
                string moniker = navigation.GetMonikerByNode(ds.Connection, Node("Bentley_DMS", "DMSDocument", "1_1"), null);

                // The moniker leads back to the same document's node.
                NavNode site = navigation.GetNodeByMoniker(ds.Connection, moniker, null);
                Assert.Equal("Site", site.Label);
                // The parent lookup is made with the LightWeightNodes flag set in the node's
                // extended data.
                site.ExtendedDataValueSetter["LightWeightNodes"] = true;
                Assert.Equal("Plans", navigation.GetParent(ds.Connection, site, null).Label);
                // Changing the id part names no document, and changing the data source part names
                // another source; both lookups give null. If the moniker lacked either text,
                // Replace would leave it unchanged, the lookup would find Site and the assertion
                // would fail.
                Assert.Null(navigation.GetNodeByMoniker(ds.Connection, moniker.Replace("{00000001-", "{00000009-"), null));
                Assert.Null(navigation.GetNodeByMoniker(ds.Connection, moniker.Replace("pw://ds/", "pw://otherds/"), null));
            }
        }

        [Fact]
        public void AFolderNumberOfZeroOrLess_NamesNoFolder()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                // Folder numbers of zero and below name no folder, so the lookup returns null for
                // both.
                Assert.Null(NavigationServiceFactory.GetService().GetNodeFromKey(ds.Connection, null, Folder("0").Key, null));
                Assert.Null(NavigationServiceFactory.GetService().GetNodeFromKey(ds.Connection, null, Folder("-1").Key, null));
            }
        }

        /// <summary>
        /// Works like Folder, but for any schema and class.
        /// </summary>
        private static NavNode Node(string schema, string className, string id) => new NavNode(new ECTypedKey("ECObjects", schema, className, id));

        /// <summary>The names in the rows of a node's view, group by group.</summary>
        private static string[] Names(DataSource ds, NavNode node, IExtendedParameters context) =>
            Groups(ViewServiceFactory.GetService().GetView(ds.Connection, node, null, context).ContentGroups).SelectMany(g => Rows(ds, g, node)).Select(r => (string)r["Name"]).ToArray();

        /// <summary>The content groups and all the groups within them.</summary>
        private static IEnumerable<ContentGroup> Groups(IEnumerable<ContentGroup> groups) => groups.SelectMany(g => new[] { g }.Concat(Groups(g.ContentGroups)));

        /// <summary>The rows of a content group's content for a node, as the content's mappers make them.</summary>
        private static DataRow[] Rows(DataSource ds, ContentGroup group, NavNode node)
        {
            // One DataSet collects the rows of every container, so mappers that write to the same
            // table name add their rows to a single table.
            DataSet rows = new DataSet();
            // Content is requested in pages of 50, with no extended parameters.
            foreach (ContentProviderPageableContainer container in ContentServiceFactory.GetService().GetContents(ds.Connection, group, node, 50, null))
            {
                // The container names its mapper by type and by assembly, and these are joined
                // into an assembly-qualified name. Type.GetType returns null for a name it cannot
                // resolve, and Activator.CreateInstance then throws.
                IElementToDatasetMapper mapper = (IElementToDatasetMapper)Activator.CreateInstance(Type.GetType(container.MapperTypeName + ", " + container.MapperAssemblyName));
                foreach (object element in container)
                    mapper.AddElementToDataset(ds.Connection, group, element, rows);
            }
            // Rows come out table by table, each table in its own row order.
            return rows.Tables.Cast<DataTable>().SelectMany(t => t.Rows.Cast<DataRow>()).ToArray();
        }

        [Fact]
        public void TheOdsImageProvider_AnswersThroughTheHost()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                // The "odsicon" kind with id 1 asks the image provider for the component icon.
                ECImage component = ImageServiceFactory.GetService().GetImage(ds.Connection, new ImageKey("odsicon", "1"));

                Assert.NotNull(component.Image);
                Assert.Equal("ODSComponent.png", component.SuggestedFileName);
            }
        }

        [Fact]
        public void TheStatusIcon_OfAStateWithoutAPictureInTheDataSource_IsTheBlankDefault()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                // The data source holds no picture for the final state, so the provider returns a
                // default image.
                ECImage final = ImageServiceFactory.GetService().GetImage(ds.Connection, new ImageKey("pwstatusicon", "FinalStatus"));

                // The default is a blank 16 by 16 image marked IsDefault, yet its suggested file
                // name still follows the state.
                Assert.Equal(new Size(16, 16), final.Image.Size);
                Assert.True(final.IsDefault);
                Assert.Equal("pw_doc_status_final.png", final.SuggestedFileName);
            }
        }
    }
}
