/*
 * Reads and edits upload-service configuration through ServiceConfigManager, and builds default
 * service, schedule and source objects for new entries. Each single-item write or remove opens the
 * configuration file, applies one change and saves it. The class holds no fields, so nothing
 * carries over between calls. CreateInstance registers a log4net provider, pointed at the running
 * executable's configuration file, before handing out an instance.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Xml;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using DatabaseType = Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto.DatabaseType;


 
using Bentley.Logging;
using Bentley.Logging.Provider;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Model
{
    internal class ServiceConfiguration
    {
        /// <summary>
        /// Logging registration happens on every call, not once per process.
        /// </summary>
        public static ServiceConfiguration CreateInstance()
        {
            Log4netProvider log4Net = new Log4netProvider(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath);           
            LoggerConfig.registerLogInterface(log4Net);

            return new ServiceConfiguration();
        }

        /// <summary>
        /// A fresh file is opened on each read and loaded with LoadFlags.None.
        /// </summary>
        public IList<ConfiguredUploadService> Read()
        {
            var configFile = ServiceConfigManager.OpenFile();
            return ServiceConfigManager.LoadCloudServices(configFile, ServiceConfigManager.LoadFlags.None);
        }

        public void Write(IList<ConfiguredUploadService> configuration)
        {
        }

        /// <summary>
        /// Open, change and save happen together, so a service edit is persisted independently of
        /// any other pending edits.
        /// </summary>
        public void WriteOneService(ConfiguredUploadService service)
        {
            var configFile = ServiceConfigManager.OpenFile();
            ServiceConfigManager.PutCloudService(configFile, service);
            configFile.Save();
        }

        public void RemoveOneService(Guid serviceId)
        {
            var configFile = ServiceConfigManager.OpenFile();
            ServiceConfigManager.RemoveCloudService(configFile, serviceId);
            configFile.Save();
        }

        public void WriteOneDatasource(ConfiguredUploadService service, Type pluginType, ConfiguredUploadSource source)
        {
            var configFile = ServiceConfigManager.OpenFile();
            ServiceConfigManager.PutPluginSource(configFile, service, pluginType, source);
            configFile.Save();
        }

        public void RemoveOneDatasource(Guid serviceId, Guid sourceId)
        {
            var configFile = ServiceConfigManager.OpenFile();
            ServiceConfigManager.RemovePluginSource(configFile, serviceId, sourceId);
            configFile.Save();
        }

        public ConfiguredUploadService ReReadOne(ConfiguredUploadService configuration)
        {
            return configuration;
        }

        /// <summary>
        /// Each new service gets a random Guid, fixed service and authority URIs, an empty final
        /// ServiceAuthentication argument and an empty source list.
        /// </summary>
        public ConfiguredUploadService CreateNew()
        {
            return new ConfiguredUploadService((Guid.NewGuid()), new Uri("https://upload-service.example/") , new ServiceAuthentication
                (new Uri("https://login.microsoftonline.com/YOUR_TENANT_ID"), "https://upload-service.example/v1/", ""),
                new List<ConfiguredUploadSource>());
        }

        /// <summary>
        /// BeginMinute 0 to EndMinute 1440 spans 24 × 60 minutes, so together with DbUtilization
        /// 100 and WeekdayFlags.AnyDay the default run is unrestricted.
        /// </summary>
        public ScheduledRuns CreateNewRun()
        {
            return new ScheduledRuns
            {
                 BeginMinute = new Minutes(0),
                EndMinute = new Minutes(1440),
                DbUtilization = 100, // 100 percent
                SleepOnIdle = new Minutes(0.2), WeekdayFlags = WeekdayFlags.AnyDay
                
            };
        }

        /// <summary>
        /// One source is made per plugin, so an empty plugins array returns an empty array.
        /// </summary>
        public ConfiguredUploadSource[] CreateNewSource(ConfiguredUploadService svc, IUploadPlugin[] plugins)
        {
            var newSources = new List<ConfiguredUploadSource>();
            foreach (var plugin in plugins)
            {
                var scheduleNames = plugin.GetScheduledTaskNames();
                // Select is lazy, so CreateNewRun runs during ToDictionary and each task name gets
                // its own ScheduledRuns instance. Duplicate task names make ToDictionary throw.
                var schedules = scheduleNames.Select(t => new {Name = t, Schedule = CreateNewRun()});
              
                var sourceConfig = new XmlDocument();
                sourceConfig.LoadXml("<pluginConfiguration/>");
             
                // For task names "A" and "B", the dictionary becomes {A: [run], B: [run]}, next to
                // one separate default run and the empty pluginConfiguration root element.
                newSources.Add(new ConfiguredUploadSource(Guid.NewGuid(), plugin,1000, sourceConfig.DocumentElement,new[] { CreateNewRun() }.ToList(), schedules.ToDictionary(e => e.Name, e => (IList<ScheduledRuns>)new[] { e.Schedule }.ToList())));
            }
            return newSources.ToArray();
        }
    }
}
