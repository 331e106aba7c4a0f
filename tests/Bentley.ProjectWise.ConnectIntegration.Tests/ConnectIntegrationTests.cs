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
            aaApi_SetLastError(58010, "Access denied", "no write right");
            AaApiErrorException error = AaApiErrorException.CreateFromLastError();
            Assert.Equal(58010, error.ErrorId);
            Assert.Equal("Access denied", error.Message);
            Assert.Equal("no write right", error.Detail);
        }

        [Fact]
        public void Datasource_FullNameSplitsIntoServerAndName()
        {
            var datasource = new DatasourceModel(IntPtr.Zero, "server.example:Projects");
            Assert.Equal("server.example", datasource.ServerName);
            Assert.Equal("Projects", datasource.Name);
        }

        [Fact]
        public void ProjectPortalTab_IsAddedOnceAndShowsTheConnectedProjectsPortal()
        {
            var core = new ProjectPortalPreviewCore();
            Assert.True(PreviewPane.AddNewTab(core));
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
                Assert.Null(core.GetPortalUrl(inside));   // nobody signed in

                ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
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
    }
}
