/*
 * Drives the configuration model through one service's life while a ServiceConfigFileLock is held.
 * A service is written, and one new source is created for each of two plug-ins. Both sources are
 * written and read back, and removing one leaves the other.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Xunit;
using Bentley.CONNECT.Analytics.UploadService.Tests;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    public class ServiceConfigurationTests
    {
        [Fact]
        public void NewSourcesOfBothPluginsAreWrittenReadBackAndRemoved()
        {
            using (var file = new ServiceConfigFileLock())
            {
                var model = ServiceConfiguration.CreateInstance();
                Assert.Empty(model.Read().Single().PluginSources); // OpenFile made the clean file
                // The service starts with no sources; its authentication holds an account and a
                // refresh token given as a JSON string.
                var service = new ConfiguredUploadService(Guid.NewGuid(), new Uri("http://localhost:8080/"),
                    new ServiceAuthentication(new Uri("http://localhost:8080/"), "svc-account", "{\"refresh_token\":\"r\"}"), new ConfiguredUploadSource[0]);
                model.WriteOneService(service);

                // When writing, the test pairs sources[0] with UploadPlugin and sources[1] with
                // the transmittals plug-in. Each new source gets a single task schedule keyed
                // collection and one publishing schedule for any day.
                var sources = model.CreateNewSource(service, new IUploadPlugin[] { new UploadPlugin(), new global::TransmittalsPlugin.TransmittalsPlugin() });
                Assert.Equal(2, sources.Length);
                Assert.All(sources, s => Assert.Equal(new[] { "collection" }, s.TaskSchedules.Keys));
                Assert.All(sources, s => Assert.Equal(WeekdayFlags.AnyDay, s.PublishingSchedule.Single().WeekdayFlags));
                model.WriteOneDatasource(service, typeof(UploadPlugin), sources[0]);
                model.WriteOneDatasource(service, typeof(global::TransmittalsPlugin.TransmittalsPlugin), sources[1]);

                var read = model.Read().Single(s => s.ServiceId == service.ServiceId);
                Assert.Equal("svc-account", read.Authentication.Account);
                // Ids are sorted on both sides, so the order in which Read returns sources does
                // not matter.
                Assert.Equal(sources.Select(s => s.SourceId).OrderBy(g => g), read.PluginSources.Select(s => s.SourceId).OrderBy(g => g));
                // Reading back yields a PluginInstance of the plug-in type the source was written
                // with.
                Assert.IsType<UploadPlugin>(read.PluginSources.Single(s => s.SourceId == sources[0].SourceId).PluginInstance);

                model.RemoveOneDatasource(service.ServiceId, sources[0].SourceId);
                Assert.Equal(new[] { sources[1].SourceId }, model.Read().Single(s => s.ServiceId == service.ServiceId).PluginSources.Select(s => s.SourceId));
            }
        }
    }
}
