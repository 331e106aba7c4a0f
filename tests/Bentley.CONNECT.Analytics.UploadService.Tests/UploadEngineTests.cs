/*
 * Starts the real UploadEngine against a service.config built from the shipped one, with each
 * plugin entry rewritten to a recording test plugin. The test then watches the log4net output and
 * the plugin's list of requested sources. RecordingPlugin notes each source request as its type
 * name plus the dbtype element and then throws, so every job that needs a source fails and logs
 * that failure. ServiceConfigFileLock guards the machine-wide config file and restores it
 * afterwards.
 */
using System;
using System.Collections.Concurrent;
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
    /// <summary>An upload plug-in that the test's service.config names; it records the sources the service asks of it.</summary>
    public class RecordingPlugin : IUploadPlugin
    {
        /// <summary>
        /// Static and concurrent, because the engine's jobs on several threads and both plugin
        /// types add to the same bag; it is never cleared.
        /// </summary>
        public static readonly ConcurrentBag<string> SourcesAsked = new ConcurrentBag<string>();

        public IConnectedSource GetConnectedSource(XmlNode configuration)
        {
            // GetType().Name yields the subclass name for OtherRecordingPlugin, so entries show
            // which plugin entry was asked.
            SourcesAsked.Add(GetType().Name + " " + configuration.SelectSingleNode("dbtype").InnerText);
            throw new InvalidOperationException("no source in this test");
        }

        public IList<string> GetScheduledTaskNames()
        {
            // One task name, so the engine schedules a collection job for each source.
            return new[] { "collection" };
        }
    }

    /// <summary>The second plug-in that the test's service.config names.</summary>
    public class OtherRecordingPlugin : RecordingPlugin
    {
    }

    public class UploadEngineTests
    {
        /// <summary>
        /// Returns the shipped config's XML text with every plugin entry pointed at a test plugin
        /// type in this assembly.
        /// </summary>
        private static string ShippedConfigWithRecordingPlugin()
        {
            // The loop below walks up from the test's base directory until it reaches the one that
            // holds the shipped service folder.
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "074_BentleyCONNECTAnalyticsUploadSer"))) dir = Path.GetDirectoryName(dir);
            var doc = new XmlDocument();
            doc.Load(Path.Combine(dir, "074_BentleyCONNECTAnalyticsUploadSer", "src", "service.config"));
            var plugins = doc.SelectNodes("//plugin").Cast<XmlElement>().ToList();
            foreach (var plugin in plugins)
            {
                // The entry whose assembly is TransmittalsPlugin maps to OtherRecordingPlugin and
                // all others to RecordingPlugin, so the two sources can be told apart.
                var type = plugin.GetAttribute("assembly") == "TransmittalsPlugin" ? typeof(OtherRecordingPlugin) : typeof(RecordingPlugin);
                plugin.SetAttribute("assembly", type.Assembly.GetName().Name);
                plugin.SetAttribute("type", type.FullName);
            }

            return doc.OuterXml;
        }

        [Fact]
        public void StartedServiceLogsTheRefusedLicenceAndServicesTheSourcesThatHaveAnAccount()
        {
            // The lock is taken before writing the file and released in the finally block, which
            // also restores the file.
            var file = new ServiceConfigFileLock();
            File.WriteAllText(file.Path, ShippedConfigWithRecordingPlugin());
            var engine = new UploadEngine();
            var memory = new MemoryAppender();
            // The repository that belongs to the assembly of Bentley.Logging.LoggerFactory is
            // routed into an in-memory appender at every level.
            var repository = (Hierarchy)LogManager.GetRepository(typeof(Bentley.Logging.LoggerFactory).Assembly);
            BasicConfigurator.Configure(repository, memory);
            repository.Root.Level = Level.All;
            try
            {
                // The first licence check is due 1.5 minutes after the start: bring it forward.
                typeof(UploadEngine).GetField("m_nextLicCheck", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(engine, DateTime.MinValue);
                // Started only after the licence check was brought forward, so that check runs in
                // the first cycle.
                engine.Start();

                Func<string, bool> logged = text => memory.GetEvents().Any(e => e.RenderedMessage.Contains(text));
                // Polls for up to 100 × 100 ms, about ten seconds.
                for (int i = 0; i < 100 && !logged("Failed to record a SELECTServer licensing usage"); i++) Thread.Sleep(100);
                Assert.True(logged("Failed to record a SELECTServer licensing usage: license status = LS_NO_LICENSE"));

                // The queue upload and the collection of both sources of the service with an account ask for their source.
                for (int i = 0; i < 100 && RecordingPlugin.SourcesAsked.Distinct().Count() < 2; i++) Thread.Sleep(100);
                Thread.Sleep(1000);
                Assert.True(logged("Woken up to nudge plugin source servicing jobs"));
                // Distinct, since the jobs may ask for the same source more than once.
                Assert.Equal(new[] { "OtherRecordingPlugin SqlServer", "RecordingPlugin SqlServer" }, RecordingPlugin.SourcesAsked.Distinct().OrderBy(a => a));
                Assert.True(logged("Task [Bentley.CONNECT.Analytics.UploadService.QueueUploadJob.Execute] execution failed. Exception: no source in this test"));
                Assert.True(logged("Task [Bentley.CONNECT.Analytics.UploadService.ScheduledPluginTaskExecutionJob.Execute] execution failed. Exception: no source in this test"));
            }
            finally
            {
                // Stopped before logging is reset and the config file restored.
                engine.Stop();
                repository.ResetConfiguration();
                file.Dispose();
            }
        }
    }
}
