using System;
using Microsoft.Win32;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    /// <summary>
    /// Registers the Transmittals configuration plug-in (094) where Plugins.LoadPlugins looks for it (Mono keeps HKLM
    /// as files), and removes the key afterwards unless it was there before.
    /// </summary>
    internal sealed class ConfigPluginRegistration : IDisposable
    {
        private const string KeyName = @"Software\Bentley\Connect\UploadServiceConfig\Plugins\Transmittals";
        private readonly bool m_registered;

        public ConfigPluginRegistration()
        {
            m_registered = Registry.LocalMachine.OpenSubKey(KeyName) != null;
            using (var key = Registry.LocalMachine.CreateSubKey(KeyName))
            {
                key.SetValue("assembly", "Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin");
                key.SetValue("type", "Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin.Plugin");
            }
        }

        public void Dispose()
        {
            if (!m_registered) Registry.LocalMachine.DeleteSubKeyTree(KeyName);
        }
    }

    /// <summary>The tests that register the plug-in run one after the other.</summary>
    [CollectionDefinition("Config plug-in registry")]
    public class ConfigPluginRegistryCollection
    {
    }
}
