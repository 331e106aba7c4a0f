// Stand-in for the rendition service calls (aaRendsvc) of rendsvccli2, the DMS client's bridge to its native
// rendition service: a host that cannot be had. The service's active jobs are held in memory; SubmitJob (the host's
// part) adds one for the current session's data source, and Pause, Resume and Stop change or end it.
using System;
using System.Collections.Generic;
using System.Linq;

namespace rendsvccli2
{
    public static class aaRendsvc
    {
        /// <summary>Error id of the rendition service's errors; their detail names the cause.</summary>
        private const int ServiceErrorId = 58968;

        public enum GetServerStatusFlag { aaSSFlag_SettingsJobs = 0x3 }

        [Flags]
        public enum ServerStatusFlag { aaSSFlag_Authorized = 0x1 }

        public enum PauseJobFlag { aaPSJFlag_None = 0 }

        public enum ResumeJobFlag { aaRSJFlag_None = 0 }

        public enum StopJobFlag { aaCSJFlag_None = 0 }

        public enum ServiceStatus
        {
            aaSvcStatus_Running = 1,
            aaSvcStatus_NotRunning = 2,
            aaSvcStatus_Pausing = 3,
            aaSvcStatus_Paused = 4
        }

        public enum JobDataStatus
        {
            JobDataStatus_Creating = 0,
            JobDataStatus_Processing = 1,
            JobDataStatus_Pausing = 2,
            JobDataStatus_Paused = 3,
            JobDataStatus_Paused_Cancelled = 4,
            JobDataStatus_Paused_Failed = 5,
            JobDataStatus_Aborting = 6
        }

        public class JobData
        {
            public int JobID;
            public string JobName;
            public JobDataStatus JobStatus;
            public string PWDataSource;
            public string User;
            public DateTime StartTimeUtc;
            public TimeSpan Duration;
            public int NumDocs;
            public int NumDocsInProgress;
            public int NumDocsSuccess;
            public int NumDocsFailure;

            internal JobData Copy()
            {
                return (JobData)MemberwiseClone();
            }
        }

        public struct ServerStatus
        {
            public ServerStatusFlag Flags;
            public ServiceStatus ServiceStatus;
            public JobData[] JobsData;
        }

        private static readonly List<JobData> s_jobs = new List<JobData>();

        /// <summary>Submits a rendition job of the given number of documents for the current session; returns its id.</summary>
        public static int SubmitJob(string jobName, int numDocs)
        {
            aaApi.Session session = aaApi.CurrentSession();
            if (session == null)
            {
                aaApi.SetLastError(1, "No session is open.", "InvalidSession");
                return 0;
            }
            lock (s_jobs)
            {
                JobData job = new JobData
                {
                    JobID = s_jobs.Count == 0 ? 1 : s_jobs.Max(j => j.JobID) + 1,
                    JobName = jobName,
                    JobStatus = JobDataStatus.JobDataStatus_Processing,
                    PWDataSource = session.DatasourceName,
                    User = session.UserName,
                    StartTimeUtc = DateTime.UtcNow,
                    NumDocs = numDocs,
                    NumDocsInProgress = numDocs
                };
                s_jobs.Add(job);
                return job.JobID;
            }
        }

        /// <summary>The service's status and the active jobs of the current session's data source.</summary>
        public static bool GetServerStatus(GetServerStatusFlag flags, ref ServerStatus serverStatus)
        {
            aaApi.Session session = aaApi.CurrentSession();
            if (session == null)
                return aaApi.SetLastError(1, "No session is open.", "InvalidSession");

            lock (s_jobs)
            {
                serverStatus.Flags = ServerStatusFlag.aaSSFlag_Authorized;
                serverStatus.ServiceStatus = ServiceStatus.aaSvcStatus_Running;
                serverStatus.JobsData = s_jobs.Where(j => j.PWDataSource == session.DatasourceName).Select(j =>
                {
                    JobData copy = j.Copy();
                    copy.Duration = DateTime.UtcNow - j.StartTimeUtc;
                    return copy;
                }).ToArray();
            }
            return true;
        }

        public static bool PauseJob(PauseJobFlag flags, int jobID)
        {
            return ChangeJob(jobID, job => job.JobStatus == JobDataStatus.JobDataStatus_Creating || job.JobStatus == JobDataStatus.JobDataStatus_Processing,
                job => job.JobStatus = JobDataStatus.JobDataStatus_Paused);
        }

        public static bool ResumeJob(ResumeJobFlag flags, int jobID)
        {
            return ChangeJob(jobID, job => job.JobStatus == JobDataStatus.JobDataStatus_Paused || job.JobStatus == JobDataStatus.JobDataStatus_Paused_Failed,
                job => job.JobStatus = JobDataStatus.JobDataStatus_Processing);
        }

        /// <summary>Stops the job: it leaves the active jobs.</summary>
        public static bool StopJob(StopJobFlag flags, int jobID, string comment)
        {
            return ChangeJob(jobID, job => true, job => s_jobs.Remove(job));
        }

        private static bool ChangeJob(int jobID, Func<JobData, bool> canChange, Action<JobData> change)
        {
            aaApi.Session session = aaApi.CurrentSession();
            if (session == null)
                return aaApi.SetLastError(1, "No session is open.", "InvalidSession");

            lock (s_jobs)
            {
                JobData job = s_jobs.FirstOrDefault(j => j.JobID == jobID && j.PWDataSource == session.DatasourceName);
                if (job == null)
                    return aaApi.SetLastError(ServiceErrorId, string.Format("The job {0} does not exist.", jobID), "JobDoesNotExist");
                if (!canChange(job))
                    return aaApi.SetLastError(ServiceErrorId, string.Format("The job {0} cannot change from {1}.", jobID, job.JobStatus), "InvalidJobState");
                change(job);
                return true;
            }
        }
    }
}
