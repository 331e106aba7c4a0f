namespace Bentley.CONNECT.Analytics.ServiceConfigLib
{
    using Sections;
    using System;
    using System.Collections.Generic;
    using System.Configuration;
    using System.IO;
    using Newtonsoft.Json;
    using System.Linq;
    using Bentley.CONNECT.Analytics.UploadClient;
    using UploadPluginCommon;
    using System.Reflection;

    /// <summary>
    /// Provides methods helping manipulate the service config file.
    /// </summary>
    public class ServiceConfigManager
    {
        /// <summary>
        /// Specify how to handle incorrectly formed configurations as they are loaded. 
        /// </summary>
        [Flags]
        public enum LoadFlags
        {
            /// <summary>
            /// Include all configured items, no matter how incorrectly formed.
            /// </summary>
            None = 0,
            /// <summary>
            /// Exclude configured items without Plugins when loading.
            /// </summary>
            IgnorePluginLess = 0x0001,
            /// <summary>
            /// Exclude configured items without Sources when loading.
            /// </summary>
            IgnoreSourceLess = 0x0002,
        }

        private static string MakeCleanConfigContent()
        {
            string fmt = @"<?xml version=""1.0"" encoding=""utf-8"" ?>
                                    <configuration>
                                      <configSections>
                                        <section name=""uploadSettings"" type=""{0}, {1}""></section>
                                      </configSections>
                                      <uploadSettings>
                                        <cloudServiceSettings id=""005F5B7B-7413-461e-878C-34188F986B22"" uri=""https://cloud-service.example/"">
                                          <authentication uri="""" account="""" token="""" />
                                        </cloudServiceSettings>
                                      </uploadSettings>
                                    </configuration>
                    ";
            return string.Format(fmt,
                    typeof(UploadConfigurationSection).FullName,
                    typeof(UploadConfigurationSection).Assembly.GetName().Name);
        }

        /// <summary>
        /// Open the configuration file for the service.
        /// </summary>
        /// <returns>
        /// Returns the loaded configuration.
        /// </returns>
        /// <remarks>
        /// If the configuration file does not already exist, it will be created.
        /// </remarks>
        public static System.Configuration.Configuration OpenFile()
        {
            var programFolder = Path.Combine(
                 Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                 "Bentley",
                 Assembly.GetExecutingAssembly().GetName().Name);
            if (!Directory.Exists(programFolder))
            {
                Directory.CreateDirectory(programFolder);
            }

            var fileName = Path.Combine(programFolder, "service.config");

            if (!File.Exists(fileName))
            {
                // create the file, with "empty" content
                using (var file = File.OpenWrite(fileName))
                {
                    var w = new StreamWriter(file);
                    w.Write(MakeCleanConfigContent());
                    w.Flush();
                }
            }
            // we want to force use of our own file, not whatever file name MS runtime thinks is right
            var map = new ExeConfigurationFileMap() {ExeConfigFilename = fileName};
            
            return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
        }

        /// <summary>
        /// Insert the configuration for a cloud service.
        /// </summary>
        /// <param name="config">
        /// An open <see cref="System.Configuration.Configuration"/> object, for example as returned by
        /// <see cref="OpenFile()"/>
        /// </param>
        /// <param name="service">
        /// The new <see cref="ConfiguredUploadService"/> to configure
        /// </param>
        public static void PutCloudService(System.Configuration.Configuration config, ConfiguredUploadService service)
        {
            var uploadSection = (UploadConfigurationSection) config.GetSection("uploadSettings");

            var auth = new ServiceAuthenticationElement()
            {
                Uri = service.Authentication.Uri,
                Evidence = service.Authentication.Evidence,
            };

            var selected = uploadSection.Services.Cast<CloudServiceSettingsElement>()
                .SingleOrDefault(e => object.Equals(e.Id, service.ServiceId));

            if (selected == null)
            {
                selected = new CloudServiceSettingsElement()
                {
                    Id = service.ServiceId,
                    Uri = service.Uri,
                    Authentication = auth,
                };
                uploadSection.Services.Add(selected);
            }
            else
            {
                selected.Uri = service.Uri;
                selected.Authentication = auth;
            }
        }

        /// <summary>
        /// Remove a cloud service from the configuration
        /// </summary>
        /// <param name="config">
        /// An open <see cref="System.Configuration.Configuration"/> object, for example as returned by
        /// <see cref="OpenFile()"/>
        /// </param>
        /// <param name="serviceId">
        /// The identifier of the service to configure
        /// </param>
        public static void RemoveCloudService(System.Configuration.Configuration config, Guid serviceId)
        {
            var uploadSection = (UploadConfigurationSection)config.GetSection("uploadSettings");
            uploadSection.Services.Remove(serviceId);
        }


        /// <summary>
        /// Insert the configuration for a source.
        /// </summary>
        /// <param name="config">
        /// An open <see cref="System.Configuration.Configuration"/> object, for example as returned by
        /// <see cref="OpenFile()"/>
        /// </param>
        /// <param name="service">
        /// The service as which to configure the source
        /// </param>
        /// <param name="pluginType">
        /// The type for the plugin
        /// </param>
        /// <param name="source">
        ///  The new <see cref="ConfiguredUploadSource"/> to configure
        /// </param>
        public static void PutPluginSource(System.Configuration.Configuration config, ConfiguredUploadService service, Type pluginType, ConfiguredUploadSource source)
        {
            var uploadSection = (UploadConfigurationSection)config.GetSection("uploadSettings");
            var selectedService = uploadSection.Services.Cast<CloudServiceSettingsElement>()
                .Single(e => object.Equals(e.Id, service.ServiceId));

            var plugins = selectedService.Plugins;
            if (plugins == null)
            {
                plugins = new PluginCollection();
                selectedService.Plugins = plugins;
            }

            var selectedPlugin = plugins.Cast<PluginElement>()
                .SingleOrDefault(p => object.Equals(p.AssemblyName, pluginType.Assembly.GetName().Name) && object.Equals(p.TypeName, pluginType.FullName));

            if (selectedPlugin == null)
            {
                var newNode = new PluginElement()
                {
                    AssemblyName = pluginType.Assembly.GetName().Name,
                    TypeName = pluginType.FullName,
                };

                plugins.Add(newNode);
                selectedPlugin = newNode;
            }

            var coConfig = new PluginConfigurationElement()
            {
                Value = source.SourceConfigurationEncrypted,
            };

            var schedule = new ScheduledPushElement(source.MaxItemsPerPush, source.PublishingSchedule);
            var scheduled = new ScheduledTasksCollection(source.TaskSchedules.Select(p => new ScheduledTaskElement(p)).ToList());

            var selectedSource = selectedPlugin.Sources.Cast<UploadSourceElement>()
                    .SingleOrDefault(s => object.Equals(s.Id, source.SourceId));

            if (selectedSource == null)
            {
                var newNode = new UploadSourceElement()
                {
                    Id = source.SourceId,
                    PluginConfiguration = coConfig,
                    QueuePushSchedule = schedule,
                    ScheduledTasks = scheduled,
                };

                selectedPlugin.Sources.Add(newNode);
            }
            else
            {
                selectedSource.PluginConfiguration = coConfig;
                selectedSource.QueuePushSchedule = schedule;
                selectedSource.ScheduledTasks = scheduled;
            }
        }

        /// <summary>
        /// Remove a source from the configuration
        /// </summary>
        /// <param name="config">
        /// An open <see cref="System.Configuration.Configuration"/> object, for example as returned by
        /// <see cref="OpenFile()"/>
        /// </param>
        /// <param name="serviceId">
        /// The identifier of the service as which to configure the source.
        /// </param>
        /// <param name="sourceId">
        /// The identifier of the source to be configured.
        /// </param>
        public static void RemovePluginSource(System.Configuration.Configuration config, Guid serviceId, Guid sourceId)
        {
            var uploadSection = (UploadConfigurationSection)config.GetSection("uploadSettings");
            var selectedService = uploadSection.Services.Cast<CloudServiceSettingsElement>()
                .Single(e => object.Equals(e.Id, serviceId));

            if (selectedService.Plugins == null)
            {
                return;
            }

            foreach (var plugin in selectedService.Plugins.Cast<PluginElement>())
            {
                plugin.Sources.Remove(sourceId);
            }
        }

        /// <summary>
        /// Create <see cref="ConfiguredUploadService"/> objects based on a configuration.
        /// </summary>
        /// <param name="config">
        /// The configuration previously opened e.g. by <see cref="OpenFile()"/>
        /// </param>
        /// <param name="flags">
        /// The <see cref="LoadFlags"/> desired.
        /// </param>
        /// <returns>
        /// Returns the loaded configuration.
        /// </returns>
        public static IList<ConfiguredUploadService> LoadCloudServices(System.Configuration.Configuration config, LoadFlags flags)
        {
            var list = new List<ConfiguredUploadService>();

            var section = (UploadConfigurationSection)config.GetSection("uploadSettings");

            if (section == null)
            {
                return list;
            }

            foreach (var service in section.Services.Cast<CloudServiceSettingsElement>())
            {
                List<ConfiguredUploadSource> sources = new List<ConfiguredUploadSource>();

                var plugins = service.Plugins ?? new PluginCollection();
                if (!flags.HasFlag(LoadFlags.IgnorePluginLess) || plugins.Count != 0)
                {
                    foreach (var plugin in plugins.Cast<PluginElement>())
                    {

                        LoggingExtensions.GetLogger<ServiceConfigManager>(null, MethodBase.GetCurrentMethod()).info("Loading plugin: {0}", plugin.AssemblyName);
                        Assembly assy = Assembly.Load(plugin.AssemblyName);
                        var emptyPlugin = (IUploadPlugin) assy.CreateInstance(plugin.TypeName);

                        foreach (var source in plugin.Sources.Cast<UploadSourceElement>())
                        {
                            var pluginConf = source.PluginConfiguration.Value;
                            var pushSchedule =
                                source.QueuePushSchedule.ScheduledRuns.Cast<ScheduledRunsElement>().Select(sh => sh.ScheduledRuns).ToList();

                            var selectTasks = source.ScheduledTasks.Cast<ScheduledTaskElement>().ToList();

                            var taskSchedules = selectTasks.ToDictionary(t => t.Name,
                                t => (IList<ScheduledRuns>) t.ScheduledRuns.Cast<ScheduledRunsElement>().Select(sh => sh.ScheduledRuns).ToList());

                            uint pushMaxItemCount = source.QueuePushSchedule.MaxItemsPerPush;

                            var configuredSource = new ConfiguredUploadSource(source.Id, emptyPlugin, pushMaxItemCount,
                                pluginConf, pushSchedule, taskSchedules);

                            sources.Add(configuredSource);
                        }
                    }

                    if (!flags.HasFlag(LoadFlags.IgnoreSourceLess) || sources.Count != 0)
                    {
                        var auth = string.IsNullOrWhiteSpace(service.Authentication.Evidence)
                            ? new ServiceAuthentication(service.Authentication.Uri, service.Authentication.Account,
                                service.Authentication.Token)
                            : new ServiceAuthentication(service.Authentication.Uri, service.Authentication.Evidence);

                        var newItem = new ConfiguredUploadService(service.Id, service.Uri, auth, sources);
                        list.Add(newItem);

                    }
                }
            }
            return list;
        }
    }
}
