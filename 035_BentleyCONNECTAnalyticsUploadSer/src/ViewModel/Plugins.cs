/*
 * Loads the configuration plugins listed in the registry once and hands out copies of that list.
 * Get holds a lock, so only one caller runs LoadPlugins, and the result is cached in s_plugins.
 * Each call returns a new array, so callers cannot change the cached list.
 */
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using Microsoft.Win32;
using System.Reflection;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    static class Plugins
    {
        private static List<IUploadServiceConfigPlugin> s_plugins;
        private static readonly object s_lock = new object();


        public static IUploadServiceConfigPlugin[] Get()
        {
            lock (s_lock)
            {
                if (s_plugins == null)
                {                    
                    LoadPlugins();
                }

                // If LoadPlugins threw, s_plugins stays null and the next call tries again, while
                // the fallback keeps the result non-null.
                return (s_plugins ?? new List<IUploadServiceConfigPlugin>()).ToArray();
            }
        }


        private static void LoadPlugins()
        {
            List<IUploadServiceConfigPlugin> plugins = new List<IUploadServiceConfigPlugin>();


            // When this key is absent, an empty list is cached. Each subkey describes one plugin
            // through its "assembly" and "type" values.
            var pluginsKey = Registry.LocalMachine.OpenSubKey(@"Software\Bentley\Connect\UploadServiceConfig\Plugins");
            if (pluginsKey != null)
            {
                var pluginsReg = pluginsKey.GetSubKeyNames();
                foreach (var pluginName in pluginsReg)
                {
                    var pluginKey = pluginsKey.OpenSubKey(pluginName);
                    if (pluginKey != null)
                    {
                        var assemblyName = (string) pluginKey.GetValue("assembly");
                        var assembly = Assembly.Load(assemblyName);
                        var plugInstance = (IUploadServiceConfigPlugin) assembly.CreateInstance((string) pluginKey.GetValue("type"));
                        plugins.Add(plugInstance);
                    }
                }
            }

            // Assigned only after every plugin has loaded, so an exception from Assembly.Load
            // leaves nothing cached.
            s_plugins = plugins;
        }
    }
}
