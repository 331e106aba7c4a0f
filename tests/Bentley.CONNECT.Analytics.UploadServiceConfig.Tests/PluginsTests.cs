/*
 * While a ConfigPluginRegistration is in scope, Plugins.Get() must list a plug-in whose upload
 * plug-in type is TransmittalsPlugin.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    /// <summary>
    /// xUnit runs the tests of one named collection one at a time.
    /// </summary>
    [Collection("Config plug-in registry")]
    public class PluginsTests
    {
        [Fact]
        public void RegisteredConfigPluginIsLoaded()
        {
            using (new ConfigPluginRegistration())
            {
                Assert.Contains(Plugins.Get(), p => p.UploadPluginType == typeof(global::TransmittalsPlugin.TransmittalsPlugin));
            }
        }
    }
}
