/*
 * These tests load the provider straight through ProviderFactory from the module and type name.
 * They check its identity and the user and connection it reads from the fixture's environment, and
 * check that a missing or null module path throws. A second test browses folders and files through
 * the provider and checks that it leaves every file and folder under the data source unchanged.
 */
using System;
using System.IO;
using DmsApi.Interfaces;
using Xunit;

namespace DmsApi.Tests
{
    public class ProviderFactoryTests
    {
        [Fact]
        public void FindsTheProviderOfTheModuleAndReportsAMissingModule()
        {
            using (var ds = new DataSourceFixture())
            {
                // This provider is created separately from the fixture's own instance. Its user
                // name and data source name match the fixture's DMS_USER and the last folder name
                // of Root.
                IDmsProvider provider = ProviderFactory.CreateProvider(DataSourceFixture.ProviderModule, "PwIntegrationProvider.Provider");
                Assert.Equal("PwIntegrationProvider.Provider", provider.GetType().FullName);
                Assert.True(provider.Initiliase("DmsApi.Tests", IntPtr.Zero));
                Assert.Equal("alice", provider.CurrentUserName);
                Assert.Equal("ds", provider.ActiveConnection.Datasource);
            }
            // These checks run after the fixture is disposed. Both a path in a folder that does
            // not exist and a null path throw InvalidOperationException.
            string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "", "idodma_mgd.dll");
            Assert.Throws<InvalidOperationException>(() => ProviderFactory.CreateProvider(missing, "PwIntegrationProvider.Provider"));
            Assert.Throws<InvalidOperationException>(() => ProviderFactory.CreateProvider(null, "PwIntegrationProvider.Provider"));
        }

        [Fact]
        public void BrowsingLeavesTheDataSourceUnchanged()
        {
            using (var ds = new DataSourceFixture())
            {
                string added = Path.Combine(ds.Root, "Added");   // a folder and a file put in by hand, without ids
                Directory.CreateDirectory(added);
                File.WriteAllText(Path.Combine(added, "memo.txt"), "memo");
                // The snapshot lists every path under Root, with each file's content, so any file
                // the browsing wrote or changed would show in the comparison.
                Func<string> snapshot = () => string.Join("\n", Array.ConvertAll(Directory.GetFileSystemEntries(ds.Root, "*", SearchOption.AllDirectories),
                    e => e + (File.Exists(e) ? "=" + File.ReadAllText(e) : "")));
                string before = snapshot();

                // The children of Folder(0) include both Proj, as Folder(1), and the Added folder,
                // which is found by its name.
                var folders = ds.Provider.Folder.GetChilds(DataSourceFixture.Folder(0));
                string addedFolder = folders.Find(f => ds.Provider.Folder.GetName(f) == "Added");
                string memo = ds.Provider.Folder.GetFiles(addedFolder)[0];

                Assert.Equal(before, snapshot());
                Assert.Contains(DataSourceFixture.Folder(1), folders);
                Assert.Equal(new[] { DataSourceFixture.Doc(5) }, ds.Provider.Folder.GetFiles(DataSourceFixture.Folder(1)));
                // Calling GetFiles again gives memo.txt the same id, even though nothing about it
                // was stored on disk.
                Assert.Equal(new[] { memo }, ds.Provider.Folder.GetFiles(addedFolder));   // the same ids at each look
                Assert.Equal("memo.txt", ds.Provider.DocumentInfo.GetName(memo));
            }
        }
    }
}
