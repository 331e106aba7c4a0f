/*
 * Checks that the forms preview tab joins the shared preview pane, accepts only items that lie in
 * a connected project, and, once a user is signed in, builds the project's forms URL from the URL
 * table named by BUDDI_URL_TABLE.
 */
using System;
using System.IO;
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;
using Xunit;

namespace Bentley.ProjectWise.ConnectIntegration.FormsIntegration.Tests
{
    public class FormsPortalPreviewCoreTests
    {
        /// <summary>
        /// A selected document, folder 3 and document 12, whose connected project is the Project
        /// field; Guid.Empty means it lies outside any project.
        /// </summary>
        class Selection : ISelectedItem
        {
            public Guid Project;
            public new ISelectedItem.Type GetType() { return ISelectedItem.Type.Document; }
            public nint GetDatasource() { return 0; }
            public int GetFolderId() { return 3; }
            public int GetDocumentId() { return 12; }
            public Guid GetConnectedProjectId() { return Project; }
            public bool IsInConnectedProject() { return Project != Guid.Empty; }
        }

        [Fact]
        public void FormsTab_JoinsThePreviewPaneAndShowsTheProjectsForms()
        {
            var forms = new FormsPortalPreviewCore();
            Assert.True(PreviewPane.AddNewTab(forms));
            // Project is left at Guid.Empty, so the tab declines the item.
            Assert.False(forms.CanDisplay(new Selection()));

            var project = Guid.NewGuid();
            var selection = new Selection { Project = project };
            Assert.True(forms.CanDisplay(selection));

            string table = Path.GetTempFileName();
            try
            {
                ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
                Environment.SetEnvironmentVariable("BUDDI_URL_TABLE", table);
                // The temporary file is still empty here, so the lookup finds no forms entry and
                // GetPortalUrl returns null.
                Assert.Null(forms.GetPortalUrl(selection));   // discovery knows no forms portal

                File.WriteAllText(table, "ConnectFormsPortalUrl 0 http://127.0.0.1:1/forms/\n");
                // The table's base URL followed by "project/" and the project GUID.
                Assert.Equal(new Uri("http://127.0.0.1:1/forms/project/" + project), forms.GetPortalUrl(selection));
            }
            finally
            {
                // Sign-out and file removal run even when an assertion fails, so later tests do
                // not inherit the sign-in.
                ConnectClientAPI.SignOut();
                File.Delete(table);
            }
        }
    }
}
