/*
 * Checks ServiceConfigManager against a temporary config file that each test instance writes and
 * deletes. Sources and a cloud service are put into an opened Configuration and saved, then a
 * fresh Configuration is opened and loaded, so every check goes through the file on disk. Further
 * tests remove one source and check that the password and token are not stored in plain text.
 * Others check the ProtectData and UnprotectData pair and the load flags that leave out services
 * without sources.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Xml;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Xunit;

namespace Bentley.CONNECT.Analytics.ServiceConfigLib.Tests
{
    /// <summary>An upload plug-in that service.config can name.</summary>
    public class NamedPlugin : IUploadPlugin
    {
        public IConnectedSource GetConnectedSource(XmlNode configuration) { throw new NotSupportedException(); }
        /// <summary>
        /// Lists collection, the same key that MakeSource uses in TaskSchedules.
        /// </summary>
        public IList<string> GetScheduledTaskNames() { return new[] { "collection" }; }
    }

    public class ServiceConfigManagerTests : IDisposable
    {
        /// <summary>
        /// The same Guid as the id attribute of the service in the starting file, and after the put
        /// a single service loads, so the put updates that entry.
        /// </summary>
        private static readonly Guid ServiceId = new Guid("005F5B7B-7413-461e-878C-34188F986B22");
        /// <summary>
        /// A new file name per test instance, and xUnit creates one instance per test, so tests
        /// never share a file.
        /// </summary>
        private readonly string m_file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".config");

        /// <summary>
        /// The starting file holds one cloud service with empty authentication values and no
        /// plug-in sources.
        /// </summary>
        public ServiceConfigManagerTests()
        {
            // The clean content that ServiceConfigManager.OpenFile writes for a new file.
            File.WriteAllText(m_file,
                "<?xml version=\"1.0\" encoding=\"utf-8\" ?><configuration><configSections>" +
                "<section name=\"uploadSettings\" type=\"Bentley.CONNECT.Analytics.ServiceConfigLib.Sections.UploadConfigurationSection, Bentley.CONNECT.Analytics.ServiceConfigLib\"></section>" +
                "</configSections><uploadSettings><cloudServiceSettings id=\"005F5B7B-7413-461e-878C-34188F986B22\" uri=\"https://cloud-service.example/\">" +
                "<authentication uri=\"\" account=\"\" token=\"\" /></cloudServiceSettings></uploadSettings></configuration>");
        }

        public void Dispose()
        {
            File.Delete(m_file);
        }

        /// <summary>
        /// Maps the temporary file as an exe configuration. Each call builds a new object from the
        /// current file content, so a load sees only what Save wrote.
        /// </summary>
        private System.Configuration.Configuration Open()
        {
            return ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap { ExeConfigFilename = m_file }, ConfigurationUserLevel.None);
        }

        /// <summary>
        /// Builds a source with the given id and plain password, 50 items per push, and one
        /// work-week run from minute 60 to 120. That run serves both as publishing schedule and as
        /// collection task schedule.
        /// </summary>
        private static ConfiguredUploadSource MakeSource(Guid id, string password)
        {
            var doc = new XmlDocument();
            doc.LoadXml("<pluginConfiguration><server>db1</server><user>dms</user><password>" + password + "</password></pluginConfiguration>");
            var run = new ScheduledRuns { WeekdayFlags = WeekdayFlags.WorkWeek, BeginMinute = new Minutes(60), EndMinute = new Minutes(120), SleepOnIdle = new Minutes(5), DbUtilization = 10 };
            return new ConfiguredUploadSource(id, new NamedPlugin(), 50, doc.DocumentElement, new List<ScheduledRuns> { run },
                new Dictionary<string, IList<ScheduledRuns>> { { "collection", new List<ScheduledRuns> { run } } });
        }

        /// <summary>
        /// Puts the service first and then each source under it, with NamedPlugin as plug-in type.
        /// A single Save writes them all.
        /// </summary>
        private void PutServiceAndSources(params ConfiguredUploadSource[] sources)
        {
            var config = Open();
            var service = new ConfiguredUploadService(ServiceId, new Uri("http://localhost:8080/"),
                new ServiceAuthentication(new Uri("http://localhost:8080/"), "svc-account", "{\"refresh_token\":\"tok-secret\"}"), sources);
            ServiceConfigManager.PutCloudService(config, service);
            foreach (var source in sources)
            {
                ServiceConfigManager.PutPluginSource(config, service, typeof(NamedPlugin), source);
            }

            config.Save();
        }

        [Fact]
        public void SourcesAndServicePutAreLoadedBack()
        {
            Guid first = Guid.NewGuid(), second = Guid.NewGuid();
            PutServiceAndSources(MakeSource(first, "pw-one"), MakeSource(second, "pw-two"));

            // LoadFlags.None keeps the service whether or not it has sources.
            var service = ServiceConfigManager.LoadCloudServices(Open(), ServiceConfigManager.LoadFlags.None).Single();

            Assert.Equal(ServiceId, service.ServiceId);
            Assert.Equal(new Uri("http://localhost:8080/"), service.Uri);
            Assert.Equal("svc-account", service.Authentication.Account);
            Assert.Equal("{\"refresh_token\":\"tok-secret\"}", service.Authentication.Token);
            // OrderBy sorts the loaded ids by their place in the put order, so the comparison does
            // not depend on load order.
            Assert.Equal(new[] { first, second }, service.PluginSources.Select(s => s.SourceId).OrderBy(g => Array.IndexOf(new[] { first, second }, g)));
            var source = service.PluginSources.Single(s => s.SourceId == second);
            Assert.IsType<NamedPlugin>(source.PluginInstance);
            Assert.Equal(50u, source.MaxItemsPerPush);
            // The password comes back in plain text through SourceConfigurationPlain, although the
            // file holds it protected.
            Assert.Equal("pw-two", source.SourceConfigurationPlain.SelectSingleNode("password").InnerText);
            var run = source.PublishingSchedule.Single();
            Assert.Equal(WeekdayFlags.WorkWeek, run.WeekdayFlags);
            Assert.Equal(60, run.BeginMinute.Amount);
            Assert.Equal(120, source.TaskSchedules["collection"].Single().EndMinute.Amount);
        }

        [Fact]
        public void RemovedSourceIsGoneAndTheOtherStays()
        {
            Guid first = Guid.NewGuid(), second = Guid.NewGuid();
            PutServiceAndSources(MakeSource(first, "pw-one"), MakeSource(second, "pw-two"));

            var config = Open();
            ServiceConfigManager.RemovePluginSource(config, ServiceId, first);
            config.Save();

            var service = ServiceConfigManager.LoadCloudServices(Open(), ServiceConfigManager.LoadFlags.None).Single();
            Assert.Equal(new[] { second }, service.PluginSources.Select(s => s.SourceId));
        }

        [Fact]
        public void PasswordsAndTokenAreStoredProtected()
        {
            PutServiceAndSources(MakeSource(Guid.NewGuid(), "pw-one"));

            string stored = File.ReadAllText(m_file);
            // Neither the source password nor the token text appears in the saved file, and an
            // encrypted element does.
            Assert.DoesNotContain("pw-one", stored);
            Assert.DoesNotContain("tok-secret", stored);
            Assert.Contains("<encrypted>", stored);
        }

        [Fact]
        public void ProtectedDataComesBackOnlyWhole()
        {
            string protectedText = ConfiguredUploadSource.ProtectData("secret");

            // Protecting the same text twice gives different output, yet each result unprotects to
            // the original.
            Assert.NotEqual(protectedText, ConfiguredUploadSource.ProtectData("secret"));
            Assert.Equal("secret", ConfiguredUploadSource.UnprotectData(protectedText));
            var raw = Convert.FromBase64String(protectedText);
            // Flipping every bit of the last byte must make UnprotectData throw rather than return
            // altered text. ThrowsAny accepts any exception type.
            raw[raw.Length - 1] ^= 0xff;
            Assert.ThrowsAny<Exception>(() => ConfiguredUploadSource.UnprotectData(Convert.ToBase64String(raw)));
        }

        [Fact]
        public void ServicesWithoutSourcesAreLeftOutWhenAsked()
        {
            // The starting file's only service has no sources, so None keeps it while both Ignore
            // flags drop it.
            Assert.Single(ServiceConfigManager.LoadCloudServices(Open(), ServiceConfigManager.LoadFlags.None));
            Assert.Empty(ServiceConfigManager.LoadCloudServices(Open(), ServiceConfigManager.LoadFlags.IgnorePluginLess));
            Assert.Empty(ServiceConfigManager.LoadCloudServices(Open(), ServiceConfigManager.LoadFlags.IgnoreSourceLess));
        }
    }
}
