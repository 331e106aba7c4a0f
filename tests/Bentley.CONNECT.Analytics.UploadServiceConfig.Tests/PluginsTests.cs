using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Microsoft.Win32;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    public class PluginsTests
    {
        [Fact]
        public void RegisteredConfigPluginIsLoaded()
        {
            const string keyName = @"Software\Bentley\Connect\UploadServiceConfig\Plugins\Transmittals";
            bool registered = Registry.LocalMachine.OpenSubKey(keyName) != null;
            using (var key = Registry.LocalMachine.CreateSubKey(keyName))
            {
                key.SetValue("assembly", "Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin");
                key.SetValue("type", "Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin.Plugin");
            }

            try
            {
                Assert.Contains(Plugins.Get(), p => p.UploadPluginType == typeof(global::TransmittalsPlugin.TransmittalsPlugin));
            }
            finally
            {
                if (!registered) Registry.LocalMachine.DeleteSubKeyTree(keyName);
            }
        }
    }
}
