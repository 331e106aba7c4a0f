/*
 * Keeps the run bookkeeping of one upload source across scheduler ticks. It holds a single
 * ScheduledJobRunState for the queue push job, one state per plugin task name created on first
 * request, and one analytics token provider factory. Because the same state instances are handed
 * to every launch, a job still running from an earlier tick can be detected and not started twice.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    /// <summary>
    /// An Object used to maintain various items necessary for tracking asynchronous tasks in the even
    /// they overlap on a slow machine
    /// </summary>
    class PluginRunState
        {
        readonly IDictionary<String, ScheduledJobRunState> m_pluginTaskJobRunStates;
        readonly ScheduledJobRunState m_queuePushJobRunState;

        public ISecurityTokenProviderFactory SecurityTokenProviderFactory
            {
            get;
            private set;
            }

        public PluginRunState()
            {
            m_queuePushJobRunState = new ScheduledJobRunState();
            m_pluginTaskJobRunStates = new Dictionary<String, ScheduledJobRunState>();

            this.SecurityTokenProviderFactory = new AnalyticsSecurityTokenProviderFactory();
            }

        public ScheduledJobRunState QueuePushJobRunState
            {
            get { return m_queuePushJobRunState; }
            }

        public ScheduledJobRunState GetPluginTaskJobRunState(String taskName)
            {
            ScheduledJobRunState result;

            // Locked so that two callers asking for the same new name share one state rather than
            // each creating its own.
            lock (m_pluginTaskJobRunStates)
                {
                if (!(m_pluginTaskJobRunStates.TryGetValue(taskName, out result)))
                    {
                    result = new ScheduledJobRunState();
                    m_pluginTaskJobRunStates[taskName] = result;
                    }
                }

            return result;
            }
        }
    }
