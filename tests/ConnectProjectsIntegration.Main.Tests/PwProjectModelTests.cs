/*
 * Tests how PwProjectModel links a project id to a Connect project id. The link is stored in a
 * data source directory given through DMS_DATASOURCE, which each test instance creates and
 * deletes. A change stays pending until CommitChanges stores it or RevertChanges drops it, and a
 * fresh PwProjectModel.Create reads the stored value back.
 */
using System;
using System.IO;
using ConnectProjectsIntegration.Ui;
using Xunit;

namespace ConnectProjectsIntegration.Main.Tests
{
    // runs over the DMS client's native stand-in (LD_LIBRARY_PATH=build/native) and a data source of its own
    public class PwProjectModelTests : IDisposable
    {
        /// <summary>
        /// A unique directory per test instance, so that associations stored by one test never
        /// reach another.
        /// </summary>
        readonly string m_datasource = Path.Combine(Path.GetTempPath(), "pwprojectmodel-" + Guid.NewGuid());

        public PwProjectModelTests()
        {
            Directory.CreateDirectory(m_datasource);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_datasource);
        }

        public void Dispose()
        {
            Directory.Delete(m_datasource, true);
        }

        [Fact]
        public void Association_IsStoredOnCommitRevertedAndRemoved()
        {
            Guid pwProject = Guid.NewGuid(), connectProject = Guid.NewGuid(), other = Guid.NewGuid();

            IBentleyConnectAssociate model = PwProjectModel.Create(pwProject);
            Assert.Null(model.ConnectProjectId);

            model.ConnectProjectId = connectProject;
            Assert.True(((PwProjectModel)model).IsModified());
            Assert.True(model.CommitChanges());
            Assert.False(((PwProjectModel)model).IsModified());
            // A new model for the same project reads the committed id, which shows it was stored
            // and not just kept in memory.
            Assert.Equal(connectProject, PwProjectModel.Create(pwProject).ConnectProjectId);

            model.ConnectProjectId = other;
            model.RevertChanges();
            Assert.Equal(connectProject, model.ConnectProjectId);

            // Committing null removes the association; a fresh model then reads null again.
            model.ConnectProjectId = null;
            Assert.True(model.CommitChanges());
            Assert.Null(PwProjectModel.Create(pwProject).ConnectProjectId);
        }

        [Fact]
        public void Commit_WithoutADatasource_FailsAndKeepsTheChange()
        {
            // DMS_DATASOURCE is cleared for this test only; the next instance's constructor sets
            // it again.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            IBentleyConnectAssociate model = PwProjectModel.Create(Guid.NewGuid());
            model.ConnectProjectId = Guid.NewGuid();
            Assert.False(model.CommitChanges());
            Assert.True(((PwProjectModel)model).IsModified());
        }
    }
}
