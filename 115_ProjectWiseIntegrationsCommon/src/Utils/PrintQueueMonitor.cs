using System;
using System.Collections.Generic;
using System.Printing;
using System.Threading;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// Watches the jobs of a printer's queue and reports each change of a job's status
    /// </summary>
    public sealed class PrintQueueMonitor : IDisposable
    {
        public class PrintJobChangeEventArgs : EventArgs
        {
            public PrintJobChangeEventArgs(int jobId, string jobName, PrintJobStatus jobStatus)
            {
                JobId = jobId;
                JobName = jobName;
                JobStatus = jobStatus;
            }

            public int JobId { get; private set; }
            public string JobName { get; private set; }
            public PrintJobStatus JobStatus { get; private set; }
        }

        public delegate void PrintJobStatusChanged(object sender, PrintJobChangeEventArgs e);

        public event PrintJobStatusChanged OnJobStatusChange;

        const int PollPeriod = 500;
        readonly string m_printerName;
        readonly Dictionary<int, PrintJobStatus> m_jobs = new Dictionary<int, PrintJobStatus>();
        Timer m_timer;

        public PrintQueueMonitor(string printerName)
        {
            m_printerName = printerName;
            m_timer = new Timer(_ => Poll(), null, PollPeriod, PollPeriod);
        }

        void Poll()
        {
            try
            {
                using (LocalPrintServer server = new LocalPrintServer())
                using (PrintQueue queue = server.GetPrintQueue(m_printerName))
                {
                    foreach (PrintSystemJobInfo job in queue.GetPrintJobInfoCollection())
                    {
                        PrintJobStatus known;
                        if (m_jobs.TryGetValue(job.JobIdentifier, out known) && known == job.JobStatus) continue;
                        m_jobs[job.JobIdentifier] = job.JobStatus;
                        if (OnJobStatusChange != null) OnJobStatusChange(this, new PrintJobChangeEventArgs(job.JobIdentifier, job.Name, job.JobStatus));
                    }
                }
            }
            catch (Exception)
            {
                // the printer or its spooler is not there (yet)
            }
        }

        public void Dispose()
        {
            if (m_timer != null) m_timer.Dispose();
            m_timer = null;
        }
    }
}
