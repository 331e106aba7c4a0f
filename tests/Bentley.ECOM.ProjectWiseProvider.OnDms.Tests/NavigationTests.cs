using System.Linq;
using Bentley.Collections;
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
    /// Navigation through the navigation service, as the EC host routes it: to the in-DMS navigation provider, whose
    /// folder enumeration reads the DMS server API and whose document queries go to the server extension; and a folder's
    /// view through the in-DMS view provider.
    /// </summary>
    public class NavigationTests
    {
        private static NavNode Folder(string id) => new NavNode(new ECTypedKey("ECObjects", "Bentley_DMS", "DMSFolder", id));

        [Fact]
        public void AFolder_HasItsSubfolders_AndWithDocumentsAsked_ItsDocuments()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                NavigationService navigation = NavigationServiceFactory.GetService();

                NavNode details = Assert.Single(navigation.GetChildren(ds.Connection, Folder("1"), 50, null));
                Assert.Equal("2", details.Key.InstanceId);
                Assert.Equal("Details", details.Label);

                IExtendedParameters withDocuments = ExtendedParameters.Create();
                withDocuments["ObjectClassInclude"] = new[] { "DMSFolder", "DMSDocument" };
                NavNode[] children = navigation.GetChildren(ds.Connection, Folder("1"), 50, withDocuments).ToArray();
                Assert.Equal(new[] { "Details", "Road", "Site" }, children.Select(c => c.Label).OrderBy(l => l));
                Assert.Equal("1_1", children.Single(c => c.Label == "Site").Key.InstanceId);
            }
        }

        [Fact]
        public void AFolderView_ListsItsDocuments_WithTheColumnsOfTheFolderView()
        {
            using (DataSource ds = new DataSource(typeof(PWNavigationProviderOnDms).Assembly))
            {
                ECView view = new ECView();
                new ProjectWiseViewProvider().GetView(ds.Connection, view, Folder("1"), null, null);

                ContentGroup list = Assert.Single(view.ContentGroups);
                Assert.Equal("10", list.CustomAttributes["PWViewInstanceId"]);
                FieldDisplayInfo version = list.FieldDisplayInfos.Single(f => f.Label == "Version");
                Assert.Equal("VersionString", ((FieldDisplayInfo)version.FieldDisplayInfoTable["DMSDocument"]).PropertyAccessor);
                IECInstance[] documents = list.Queries.SelectMany(q => ds.Service.ExecuteQuery(ds.Connection, q, -1)).Where(i => i.ClassDefinition.Name == "DMSDocument").ToArray();
                Assert.Equal(new[] { "Road A", "Site A" }, documents.Select(d => d.GetAsString("Name") + " " + d.GetAsString(version.PropertyAccessor)).OrderBy(s => s));
            }
        }

    }
}
