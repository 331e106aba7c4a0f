using System;
using System.IO;
using System.Linq;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>
    /// A transmittal of a DMS project on the deliverables service: the project's CONNECT key read from the data source's
    /// tables (the DMS client stand-in's database, DMS_DATASOURCE/.dms.db; runs with LD_LIBRARY_PATH=build/native).
    /// </summary>
    [Collection("deliverables services")]
    public class TransmittalDraftTests : IDisposable
    {
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));

        public TransmittalDraftTests()
        {
            foreach (var project in new[] { "3 Bridge", "4 Tunnel" })
            {
                Directory.CreateDirectory(Path.Combine(m_root, project.Split(' ')[1]));
                File.WriteAllText(Path.Combine(m_root, project.Split(' ')[1], ".project"), "id=" + project.Split(' ')[0] + "\n");
            }
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
            // the Bridge's CONNECT key, as the data source's administrator enters it (README)
            var ds = ProjectWise.Datasource.CreateFromActive();
            ds.SQL.Execute("insert into dms_projprop (o_projguid, o_classguid, o_propid, o_stringval) values ('"
                + ds.Projects.MakeFromLocalId(3).PersistentId + "', 'dd2c0aef-4df8-4a4a-a576-8cca385ad3e0', 4, '" + DeliverablesServices.ProjectKey + "')");
        }

        public void Dispose()
        {
            DeliverablesServices.Bts = null;
            Directory.Delete(m_root, true);
        }

        [Fact]
        public void AProjectsConnectKeyComesFromTheDataSourcesTables()
        {
            Assert.Equal(DeliverablesServices.ProjectKey, TransmittalLibrary.GetPortalProjectBcKey(3));
            Assert.Null(TransmittalLibrary.GetPortalProjectBcKey(4));
            // the DMS API reads the same association
            var ds = ProjectWise.Datasource.CreateFromActive();
            Assert.Equal(Guid.Parse(DeliverablesServices.ProjectKey), ds.Projects.GetConnectAssociation(ds.Projects.MakeFromLocalId(3), null));
            Assert.Null(ds.Projects.GetConnectAssociation(ds.Projects.MakeFromLocalId(4), null));
        }

        [Fact]
        public void ADraftIsIssuedOnTheDeliverablesService()
        {
            var server = DeliverablesServices.Start();
            var draftId = Guid.NewGuid();
            DeliverablesServices.Bts = r => r.Method == "POST" && r.Path.EndsWith("/BtsSchema/Issue")
                ? Tuple.Create(201, @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""" + Guid.NewGuid() + @""",""schemaName"":""BtsSchema"",""className"":""Issue"",""properties"":{},
                    ""relationshipInstances"":[{""className"":""Issue_Resp"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""" + Guid.NewGuid() + @""",""schemaName"":""BtsSchema"",""className"":""IssueResp"",""properties"":{""Tasks"":[]}}}]}}}")
                : null;

            TransmittalLibrary.GetInstance().IssueTransmittal(new LogScope("tests").Start("issue"), PackageId.Create(TransmittalLibrary.GetPortalProjectBcKey(3), draftId));

            var issue = server.Requests.Single(r => r.Path.EndsWith("/BtsSchema/Issue"));
            Assert.StartsWith("/bts/v2.4/Repositories/" + DeliverablesServices.ProjectKey + "/", issue.Path);
            Assert.Contains(draftId.ToString(), issue.Body);
        }
    }
}
