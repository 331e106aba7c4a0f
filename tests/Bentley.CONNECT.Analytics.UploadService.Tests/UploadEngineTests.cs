using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Core;
using log4net.Repository.Hierarchy;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadService.Tests
{
    /// <summary>An upload plug-in that the test's service.config names; it counts what the service asks of it.</summary>
    public class RecordingPlugin : IUploadPlugin
    {
        public static int Created;
        public static int SourcesAsked;

        public RecordingPlugin()
        {
            Interlocked.Increment(ref Created);
        }

        public IConnectedSource GetConnectedSource(XmlNode configuration)
        {
            Interlocked.Increment(ref SourcesAsked);
            throw new InvalidOperationException("no source in this test");
        }

        public IList<string> GetScheduledTaskNames()
        {
            return new[] { "collection" };
        }
    }

    /// <summary>The second plug-in that the test's service.config names.</summary>
    public class OtherRecordingPlugin : RecordingPlugin
    {
    }

    public class UploadEngineTests
    {
        private static string ShippedConfigWithRecordingPlugin()
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "074_BentleyCONNECTAnalyticsUploadSer"))) dir = Path.GetDirectoryName(dir);
            var doc = new XmlDocument();
            doc.Load(Path.Combine(dir, "074_BentleyCONNECTAnalyticsUploadSer", "src", "service.config"));
            var plugins = doc.SelectNodes("//plugin").Cast<XmlElement>().ToList();
            var types = new[] { typeof(RecordingPlugin), typeof(OtherRecordingPlugin) };
            for (int i = 0; i < plugins.Count; i++)
            {
                plugins[i].SetAttribute("assembly", types[i].Assembly.GetName().Name);
                plugins[i].SetAttribute("type", types[i].FullName);
            }

            return doc.OuterXml;
        }

        [Fact]
        public void StartedServiceLoadsThePluginsAsksTheLicenceAndRunsNothingBehindTheRefusal()
        {
            var file = new ServiceConfigFileLock();
            File.WriteAllText(file.Path, ShippedConfigWithRecordingPlugin());
            var engine = new UploadEngine();
            var memory = new MemoryAppender();
            var repository = (Hierarchy)LogManager.GetRepository(typeof(Bentley.Logging.LoggerFactory).Assembly);
            BasicConfigurator.Configure(repository, memory);
            repository.Root.Level = Level.All;
            try
            {
                // The first licence check is due 1.5 minutes after the start: bring it forward.
                typeof(UploadEngine).GetField("m_nextLicCheck", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(engine, DateTime.MinValue);
                engine.Start();

                Func<string, bool> logged = text => memory.GetEvents().Any(e => e.RenderedMessage.Contains(text));
                for (int i = 0; i < 100 && !logged("Failed to record a SELECTServer licensing usage"); i++) Thread.Sleep(100);
                Assert.True(logged("Failed to record a SELECTServer licensing usage: license status = LS_NO_LICENSE"));

                for (int i = 0; i < 100 && !logged("Work kick-off"); i++) Thread.Sleep(100);
                Thread.Sleep(500);
                Assert.True(logged("Work kick-off"));
                Assert.True(RecordingPlugin.Created >= 2, string.Join("\n", memory.GetEvents().Select(e => e.RenderedMessage)));
                Assert.False(logged("Woken up to nudge plugin source servicing jobs"));
                Assert.Equal(0, RecordingPlugin.SourcesAsked);
            }
            finally
            {
                engine.Stop();
                repository.ResetConfiguration();
                file.Dispose();
            }
        }
    }
}
