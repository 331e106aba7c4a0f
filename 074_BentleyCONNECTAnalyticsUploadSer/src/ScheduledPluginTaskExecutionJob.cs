/*
 * Runs one named plugin task repeatedly within a time budget. Each run opens a connected source
 * from the plugin and a status provider for its product. It then calls RunScheduledTask in a loop,
 * handing it the provider so the task can check whether the service is on for a project. The loop
 * stops when the task reports completion or the elapsed time exceeds MaxTimeSpan. Completion is
 * written to the shared PluginTaskState for PostRun to read.
 */
using System;
using System.Reflection;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using System.Xml;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    internal class ScheduledPluginTaskExecutionJob : IPluginJob
        {
        readonly private String m_taskName;
        readonly private IUploadPlugin m_plugin;
        readonly private XmlNode m_sourceConf;
        readonly private IProjectServiceStatusProviderFactory m_projectServiceStatusProviderFactory;

        public ScheduledPluginTaskExecutionJob(String taskName, IUploadPlugin plugin, XmlNode sourceConf, IProjectServiceStatusProviderFactory projectServiceStatusProviderFactory)
            {
            m_taskName = taskName;
            m_plugin = plugin;
            m_sourceConf = sourceConf;
            m_projectServiceStatusProviderFactory = projectServiceStatusProviderFactory;
            }

        public void Execute(object state)
            {
            var jobState = (PluginTaskState)state;

            var startTime = DateTime.UtcNow;
            using (var connectedSource = m_plugin.GetConnectedSource(m_sourceConf))
                {
                using (var serviceStatusProvider = m_projectServiceStatusProviderFactory.CreateProvider(connectedSource.BentleyProductId))
                    {
                    do 
                        {
                        this.GetLogger(MethodInfo.GetCurrentMethod()).debug($"Plugin scheduled task \"{m_taskName}\" is being executed");
                        Boolean taskIsComplete;

                        connectedSource.RunScheduledTask(m_taskName, serviceStatusProvider, out taskIsComplete);
                        // TaskIsComplete is set only here. On a timeout it keeps whatever the
                        // state object held, which is false for a new one from the launcher.
                        if (taskIsComplete)
                            {
                            jobState.TaskIsComplete = true;
                            break;
                            }

                        // Checked after each call, so the task runs at least once, and a single
                        // call longer than the budget is never interrupted.
                        TimeSpan delta = DateTime.UtcNow - startTime;
                        if (delta > jobState.MaxTimeSpan)
                            {
                            break;
                            }
                        this.GetLogger(MethodInfo.GetCurrentMethod()).debug($"Plugin scheduled task \"{m_taskName}\" will be repeted");
                        }
                    while (true);
                    }
                }
            }

        /// <summary>
        /// Passed from ScheduledJobLauncer through the job to PostRun. The launcher sets
        /// MaxTimeSpan, and the job sets TaskIsComplete.
        /// </summary>
        public class PluginTaskState
            {
            public TimeSpan MaxTimeSpan { get; set; }
            public Boolean TaskIsComplete { get; set; }
            }
        }
    }
