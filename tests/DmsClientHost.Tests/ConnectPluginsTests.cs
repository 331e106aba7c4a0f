/*
 * Each test creates its own data source folder holding a project folder with id 5 and points
 * DMS_DATASOURCE at it. Dispose clears the variable and deletes the folder. ProjectPropertyPage
 * ties a GUID to folder 5, and Associations reads the stored result from the .connected file.
 * PreviewPaneHost then lists the tabs for the folder, as title and Uri pairs, once a signed-in
 * client knows that GUID.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.Connect.Client.API.V1;
using Xunit;

namespace DmsClientHost.Tests
{
    // The CONNECT plug-ins (080, 015, 088) as the DMS client example host drives them, over the DMS client's native
    // stand-in (LD_LIBRARY_PATH=build/native) and a data source of its own with one project folder, id 5.
    [Collection("data source")]   // the tests of the host set the process's DMS_DATASOURCE: one at a time
    public class ConnectPluginsTests : IDisposable
    {
        /// <summary>
        /// The GUID suffix gives each test instance a separate data source folder.
        /// </summary>
        readonly string m_datasource = Path.Combine(Path.GetTempPath(), "dmsclienthost-" + Guid.NewGuid());

        public ConnectPluginsTests()
        {
            Directory.CreateDirectory(Path.Combine(m_datasource, "Bridge"));
            File.WriteAllText(Path.Combine(m_datasource, "Bridge", ".project"), "id=5\nname=Bridge\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_datasource);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Directory.Delete(m_datasource, true);
        }

        string Associations()
        {
            string store = Path.Combine(m_datasource, ".connected");
            // The file is absent until an association has been saved, so an empty string means
            // none.
            return File.Exists(store) ? File.ReadAllText(store) : "";
        }

        // as the stand-in stores a GUID: the hex digits of its bytes
        static string Stored(Guid guid)
        {
            // ToByteArray writes the first three GUID groups in little-endian order, so this
            // string differs from guid.ToString("N") in those groups.
            return BitConverter.ToString(guid.ToByteArray()).Replace("-", "").ToLowerInvariant();
        }

        [Fact]
        public void AFolderOfAConnectedProjectShowsThePortalAndFormsTabs()
        {
            PreviewPaneHost.LoadPlugins();
            // Before any association exists, folder 5 shows no tabs.
            Assert.Empty(PreviewPaneHost.SelectFolder(5));

            Guid connectProject = Guid.NewGuid();
            var page = new ProjectPropertyPage(5);
            // Associate only stages the GUID. Ok saves it.
            page.Associate(connectProject);
            Assert.True(page.Ok());

            string table = Path.GetTempFileName();
            try
            {
                // The tab links are built from the base URLs in this table, which BUDDI_URL_TABLE
                // points to.
                File.WriteAllText(table, "ConnectPortalUrl 0 http://127.0.0.1:1/portal\nConnectFormsPortalUrl 0 http://127.0.0.1:1/forms\n");
                Environment.SetEnvironmentVariable("BUDDI_URL_TABLE", table);
                // The tabs appear only after a sign-in and after the client knows a project with
                // the associated GUID.
                ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
                ConnectClientAPI.AddProject(connectProject.ToString(), "Bridge");

                var tabs = PreviewPaneHost.SelectFolder(5).ToDictionary(tab => tab.Key, tab => tab.Value);
                // The titles are sorted because the order of the dictionary's keys is not
                // guaranteed.
                Assert.Equal(new[] { "CONNECT Forms", "CONNECT Project" }, tabs.Keys.OrderBy(title => title));
                // The project tab adds "/project/index?projectId=" and the GUID to its base URL.
                // The forms tab adds "/project/" and the GUID.
                Assert.Equal(new Uri("http://127.0.0.1:1/portal/project/index?projectId=" + connectProject), tabs["CONNECT Project"]);
                Assert.Equal(new Uri("http://127.0.0.1:1/forms/project/" + connectProject), tabs["CONNECT Forms"]);
            }
            finally
            {
                // Signing out and clearing the table variable in finally leaves later tests signed
                // out, even after a failed assertion.
                ConnectClientAPI.SignOut();
                Environment.SetEnvironmentVariable("BUDDI_URL_TABLE", null);
                File.Delete(table);
            }
        }

        [Fact]
        public void TheProjectPropertyPageReadsChangesAndRevertsTheAssociation()
        {
            Guid first = Guid.NewGuid(), second = Guid.NewGuid();
            var page = new ProjectPropertyPage(5);
            // A new page reads the saved association and reports null when there is none.
            Assert.Null(page.ConnectProjectId);
            page.Associate(first);
            Assert.True(page.Ok());
            Assert.Contains(Stored(first), Associations());

            page = new ProjectPropertyPage(5);
            Assert.Equal(first, page.ConnectProjectId);
            page.Associate(second);
            // Cancel discards the staged second GUID, so both the page and the file still hold the
            // first.
            page.Cancel();
            Assert.Equal(first, page.ConnectProjectId);
            Assert.Contains(Stored(first), Associations());

            // Associating null and confirming with Ok removes the association, leaving the store
            // empty apart from whitespace.
            page.Associate(null);
            Assert.True(page.Ok());
            Assert.Null(new ProjectPropertyPage(5).ConnectProjectId);
            Assert.Equal("", Associations().Trim());
        }
    }
}
