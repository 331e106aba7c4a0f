using System;
using System.IO;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ProjectPlugin.Tests
{
    public class AssociatedProjectTests : IDisposable
    {
        readonly string _root = Path.Combine(Path.GetTempPath(), "pp_dms_" + Guid.NewGuid().ToString("N"));

        // The DMS client the plug-in logs through (the provider stand-in over an empty data source).
        public AssociatedProjectTests()
        {
            Directory.CreateDirectory(_root);
            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", _root);
            var provider = DmsApi.ProviderFactory.CreateProvider(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idodma_mgd.dll"), "PwIntegrationProvider.Provider");
            provider.Initiliase("ProjectPlugin.Tests", IntPtr.Zero);
            PwdiProjectPresentationDms.Dms.Provider = provider;
        }

        public void Dispose()
        {
            PwdiProjectPresentationDms.Dms.Provider = null;
            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Directory.Delete(_root, true);
        }

        // The plug-in as the host starts it: its Application over the host's session (set at start-up).
        static Autodesk.Revit.ApplicationServices.Application StartPlugin()
        {
            var session = new Autodesk.Revit.ApplicationServices.Application { SharedParametersFilename = "shared.txt" };
            var plugin = new ProjectPlugin.Application(IntPtr.Zero);
            typeof(ProjectPlugin.Application).GetProperty("UiControlledApplication").GetSetMethod(true)
                .Invoke(plugin, new object[] { new UIControlledApplication(new UIApplication(session)) });
            typeof(ProjectPlugin.Application).GetProperty("Instance", BindingFlags.Static | BindingFlags.Public).GetSetMethod(true)
                .Invoke(null, new object[] { plugin });
            return session;
        }

        // Associating a document with a DMS project stores the project's id in a shared parameter of the
        // document's project information (bound through a temporary shared-parameter file, the user's own file
        // setting restored); associating again replaces the id.
        [Fact]
        public void SetAssociatedProject_StoresTheProjectIdInTheProjectInformation()
        {
            var session = StartPlugin();
            var doc = new Document { PathName = Path.Combine(Path.GetTempPath(), "Tower.rvt"), Title = "Tower" };
            Assert.Null(doc.GetAssociatedProject());

            Assert.True(doc.SetAssociatedProject(@"::ODMA\DMS\F12!Cds"));
            Assert.Equal(@"::ODMA\DMS\F12!Cds", doc.GetAssociatedProject());
            Assert.Equal("shared.txt", session.SharedParametersFilename);

            Assert.True(doc.SetAssociatedProject(@"::ODMA\DMS\F13!Cds"));
            Assert.Equal(@"::ODMA\DMS\F13!Cds", doc.GetAssociatedProject());
            Assert.Equal(1, doc.ProjectInformation.Parameters.Size);
        }
    }
}
