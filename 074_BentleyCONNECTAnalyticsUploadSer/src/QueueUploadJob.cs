/*
 * Drains a plugin's queue of outgoing items to the cloud in batches. Each run opens a connected
 * source from the plugin and one payload sink for its product. It then keeps asking the source to
 * pop up to the batch limit into the sink until the source reports the queue finished or the time
 * budget in the launcher's PluginTaskState runs out. Whether the queue finished is written back to
 * that state, which ScheduledJobRunState.PostRun reads to decide whether the next launch must wait
 * out the idle sleep.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using System.Xml;
using System.Reflection;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    class QueueUploadJob : IPluginJob
        {
        readonly private IUploadPlugin m_plugin;
        readonly private XmlNode m_sourceConf;
        readonly private IPayloadSinkFactory m_payloadSinkFactory;
        readonly private UInt32 m_maxItemsPerPush;

        public QueueUploadJob(IUploadPlugin plugin, XmlNode sourceConf, IPayloadSinkFactory payloadSinkFactory, UInt32 maxItemsPerPush)
            {
            if (null == plugin)
                {
                throw new ArgumentNullException("plugin");
                }

            if (null == payloadSinkFactory)
                {
                throw new ArgumentNullException("payloadSinkFactory");
                }

            if (null == sourceConf)
                {
                throw new ArgumentNullException("sourceConf");
                }

            // A batch limit of zero is rejected here rather than passed on to PopOutgoingItems.
            if (maxItemsPerPush < 1)
                {
                throw new ArgumentException("maxItemsPerPush must be greater than zero");
                }

            m_plugin = plugin;
            m_sourceConf = sourceConf;
            m_payloadSinkFactory = payloadSinkFactory;
            m_maxItemsPerPush = maxItemsPerPush;
            }

        public void Execute(object state)
            {
            // The state must be the PluginTaskState built by ScheduledJobLauncer; any other type
            // throws InvalidCastException.
            var jobState = (ScheduledPluginTaskExecutionJob.PluginTaskState)state;
            var logger = this.GetLogger(MethodInfo.GetCurrentMethod());

            logger.debug("Queued changeset push task is being executed");

            var startTime = DateTime.UtcNow;
            using (var connectedSource = m_plugin.GetConnectedSource(m_sourceConf))
                {
                using (var sink = m_payloadSinkFactory.CreateSink(connectedSource.BentleyProductId))
                    {
                    Boolean taskIsComplete;

                    do 
                        {
                        connectedSource.PopOutgoingItems(m_maxItemsPerPush, sink, out taskIsComplete);

                        TimeSpan delta = DateTime.UtcNow - startTime;
                        // The time check comes after a pop, so each run pushes at least one batch
                        // even with a zero budget. When the budget runs out first, TaskIsComplete
                        // is set to false.
                        if (taskIsComplete || (delta > jobState.MaxTimeSpan))
                            {
                            jobState.TaskIsComplete = taskIsComplete;
                            break;
                            }
                        logger.debug(string.Format("Plugin scheduled task \"{0}\" will be repeted", "changeset publish"));
                        }
                    while (true);
                    }
                }
            }
        }
    }
