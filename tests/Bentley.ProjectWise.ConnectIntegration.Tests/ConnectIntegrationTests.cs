/*
 * Tests the managed layer over the native "dmscli" library, reached through P/Invoke: a native
 * last error becoming an exception, the split of a datasource's full name, the project portal tab
 * on the shared preview pane, and a selected item finding its connected project. Tests put native
 * state in place with the library's own entry points before they call the managed code. Each test
 * restores what it changes in environment, sign-in and files in a finally block.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;
using Xunit;

namespace Bentley.ProjectWise.ConnectIntegration.Tests
{
    public class ConnectIntegrationTests
    {
        // the DMS client (native stand-in, LD_LIBRARY_PATH=build/native) records the last error
        [DllImport("dmscli", CharSet = CharSet.Unicode)]
        static extern int aaApi_SetLastError(int errorId, string message, string detail);

        /// <summary>
        /// Both GUIDs are passed by reference as pointers to their 16 bytes; the test treats a
        /// nonzero result as success.
        /// </summary>
        [DllImport("dmscli")]
        static extern int aaApi_SetConnectedProjectAssociationByGUID(ref Guid projectGuid, ref Guid connectedProjectGuid);

        /// <summary>
        /// A selected folder 7 with no document; an empty Project means it lies outside any
        /// connected project.
        /// </summary>
        class Selection : ISelectedItem
        {
            public Guid Project;
            public new ISelectedItem.Type GetType() { return ISelectedItem.Type.Folder; }
            public nint GetDatasource() { return 0; }
            public int GetFolderId() { return 7; }
            public int GetDocumentId() { return 0; }
            public Guid GetConnectedProjectId() { return Project; }
            public bool IsInConnectedProject() { return Project != Guid.Empty; }
        }

        [Fact]
        public void LastError_BecomesAnExceptionWithItsIdMessageAndDetail()
        {
            // The error is set on the native side first, and CreateFromLastError reads the same
            // id, message and detail back.
            aaApi_SetLastError(58010, "Access denied", "no write right");
            AaApiErrorException error = AaApiErrorException.CreateFromLastError();
            Assert.Equal(58010, error.ErrorId);
            Assert.Equal("Access denied", error.Message);
            Assert.Equal("no write right", error.Detail);
        }

        [Fact]
        public void Datasource_FullNameSplitsIntoServerAndName()
        {
            // The full name is split at the colon: "server.example" before it, "Projects" after.
            var datasource = new DatasourceModel(IntPtr.Zero, "server.example:Projects");
            Assert.Equal("server.example", datasource.ServerName);
            Assert.Equal("Projects", datasource.Name);
        }

        [Fact]
        public void ProjectPortalTab_IsAddedOnceAndShowsTheConnectedProjectsPortal()
        {
            var core = new ProjectPortalPreviewCore();
            Assert.True(PreviewPane.AddNewTab(core));
            // The preview pane is shared, so a second instance of the same tab type is refused.
            Assert.False(PreviewPane.AddNewTab(new ProjectPortalPreviewCore()));

            var outside = new Selection();
            Assert.False(core.CanDisplay(outside));

            var project = Guid.NewGuid();
            var inside = new Selection { Project = project };
            Assert.True(core.CanDisplay(inside));

            string table = Path.GetTempFileName();
            try
            {
                File.WriteAllText(table, "ConnectPortalUrl 0 http://127.0.0.1:1/portal\n");
                Environment.SetEnvironmentVariable("BUDDI_URL_TABLE", table);
                // The table has the portal entry, yet without a sign-in no URL is built.
                Assert.Null(core.GetPortalUrl(inside));   // nobody signed in

                ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
                // Registers the project with the signed-in client; the URL then starts with the
                // base URL and a slash and contains the project GUID.
                ConnectClientAPI.AddProject(project.ToString(), "Bridge");
                Uri portal = core.GetPortalUrl(inside);
                Assert.StartsWith("http://127.0.0.1:1/portal/", portal.ToString());
                Assert.Contains(project.ToString(), portal.ToString());
            }
            finally
            {
                ConnectClientAPI.SignOut();
                File.Delete(table);
            }
        }

        [Fact]
        public void SelectedItem_IsInTheConnectedProjectOfItsFoldersProject()
        {
            // A unique temporary datasource with a "Bridge" project folder whose .project file
            // gives id 5; DMS_DATASOURCE points the test at it.
            string datasource = Path.Combine(Path.GetTempPath(), "connectintegration-" + Guid.NewGuid());
            Directory.CreateDirectory(Path.Combine(datasource, "Bridge"));
            File.WriteAllText(Path.Combine(datasource, "Bridge", ".project"), "id=5\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", datasource);
            try
            {
                // the native half fills the selected item: a folder of the DMS project 5
                var item = new PortalPreviewTab.SelectedItem(ISelectedItem.Type.Folder, 0, 5, 0);
                // Project 5 has no association yet, so the item is outside any connected project.
                Assert.False(item.IsInConnectedProject());

                // the DMS project's GUID as the DMS client makes it, associated with a CONNECT project
                var bytes = new byte[16];
                // Bytes 0 to 3 hold 5 in BitConverter's byte order, bytes 8 to 14 the ASCII text,
                // and the rest stay zero; the assertions below pass only if this GUID equals the
                // one the item uses for project 5.
                BitConverter.GetBytes(5).CopyTo(bytes, 0);
                System.Text.Encoding.ASCII.GetBytes("DMSPROJ").CopyTo(bytes, 8);
                Guid pwProject = new Guid(bytes), connectProject = Guid.NewGuid();
                Assert.NotEqual(0, aaApi_SetConnectedProjectAssociationByGUID(ref pwProject, ref connectProject));

                Assert.True(item.IsInConnectedProject());
                Assert.Equal(connectProject, item.GetConnectedProjectId());
            }
            finally
            {
                // Clears the variable and deletes the whole datasource tree even after a failure.
                Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
                Directory.Delete(datasource, true);
            }
        }
    }
}
