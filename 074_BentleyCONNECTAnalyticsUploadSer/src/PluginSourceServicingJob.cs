/*
 * On each run, connects one configured upload source to the scheduler. It starts a launcher for
 * the queue upload job if a payload sink factory was given, and one launcher for each plugin task
 * name that has a matching schedule. Each launcher is started with a run state from the shared
 * PluginRunState, so state persists between runs of this job and overlapping launches can be seen.
 * The launchers then decide from their schedules whether anything actually runs.
 */
using System.Reflection;

using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    /// <summary>
    /// A job that starts the queue upload job and the scheduled plugin task jobs
    /// of a configured upload source
    /// </summary>
    class PluginSourceServicingJob : IPluginJob
        {
        readonly private PluginRunState m_pluginRunState;
        private readonly ConfiguredUploadSource m_configuration;
        private readonly IPayloadSinkFactory m_payloadSinkFactory;
        private readonly IProjectServiceStatusProviderFactory m_projectServiceStatusProviderFactory;
        private readonly TaskFactory m_taskFactory;

        public PluginSourceServicingJob(PluginRunState pluginRunState, ConfiguredUploadSource configuration, IPayloadSinkFactory payloadSinkFactory, IProjectServiceStatusProviderFactory projectServiceStatusProviderFactory, TaskFactory taskFactory)
            {
            m_configuration = configuration;
            m_payloadSinkFactory = payloadSinkFactory;
            m_projectServiceStatusProviderFactory = projectServiceStatusProviderFactory;
            m_taskFactory = taskFactory;

            m_pluginRunState = pluginRunState;
            }

        public void Execute(object state)
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("Plugin source servicing job is executed");

            // Without a sink factory nothing can be pushed, so only the plugin tasks are
            // scheduled.
            if (null != m_payloadSinkFactory)
                {
                // The job and launcher are rebuilt on every Execute; only the run state object
                // carries over between calls.
                IPluginJob pushJob = new QueueUploadJob(m_configuration.PluginInstance, m_configuration.SourceConfigurationPlain, m_payloadSinkFactory, m_configuration.MaxItemsPerPush);
                ScheduledJobLauncer queuePushJobLauncer = new ScheduledJobLauncer(m_configuration.PublishingSchedule, m_taskFactory, pushJob);

                m_taskFactory.StartJob(queuePushJobLauncer, m_pluginRunState.QueuePushJobRunState);
                }

            var pluginTaskNames = m_configuration.PluginInstance.GetScheduledTaskNames();
            foreach (var pluginTaskName in pluginTaskNames)
                {
                var taskScheduleName = pluginTaskName;
                // Task names the plugin reports but the configuration has no schedule for are
                // skipped without logging.
                if (m_configuration.TaskSchedules.TryGetValue(taskScheduleName, out var taskSchedule))
                    {
                    // Fetched by name, so the same state object is reused each time this job runs.
                    // That lets the launcher see a still-running earlier instance.
                    var jobRunState = m_pluginRunState.GetPluginTaskJobRunState(taskScheduleName);

                    IPluginJob pluginTaskJob = new ScheduledPluginTaskExecutionJob(taskScheduleName, m_configuration.PluginInstance, m_configuration.SourceConfigurationPlain, m_projectServiceStatusProviderFactory);
                    ScheduledJobLauncer taskJobLauncer = new ScheduledJobLauncer(taskSchedule, m_taskFactory, pluginTaskJob);

                    m_taskFactory.StartJob(taskJobLauncer, jobRunState);
                    }
                }
            }
        }
    }
