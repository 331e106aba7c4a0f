// Stand-in for the resource strings (rendsvccli.GetResourceString) of rendsvccli2, the DMS client's bridge to its
// native rendition service client: a host that cannot be had. English texts made from the resource names.
using System.Collections.Generic;

namespace rendsvccli2
{
    public static class rendsvccli
    {
        public enum ResourceID
        {
            rid_RendsvcJobMonitorCaptionPat,
            rid_RendsvcServiceRunning,
            rid_RendsvcServiceNotRunning,
            rid_RendsvcServicePausing,
            rid_RendsvcServicePaused,
            rid_RendsvcServiceError,
            rid_RendsvcServiceUnknown,
            rid_dlg_StopJob,
            rid_dlg_PauseJob,
            rid_dlg_ResumeJob,
            rid_prog_StopJob_N,
            rid_prog_PauseJob_N,
            rid_prog_ResumeJob_N,
            rid_tbl_JobID,
            rid_tbl_JobName,
            rid_tbl_PWDataSource,
            rid_tbl_User,
            rid_tbl_StartTime,
            rid_tbl_Duration,
            rid_tbl_NumDocs,
            rid_tbl_NumDocsInProgress,
            rid_tbl_NumDocsSuccess,
            rid_tbl_NumDocsFailure,
            rid_tbl_Querying,
            rid_tbl_JobDataStatus_Creating,
            rid_tbl_JobDataStatus_Setup
        }

        private static readonly Dictionary<ResourceID, string> s_strings = new Dictionary<ResourceID, string>
        {
            { ResourceID.rid_RendsvcJobMonitorCaptionPat, "Rendition Job Monitor - {0}" },
            { ResourceID.rid_RendsvcServiceRunning, "Service running" },
            { ResourceID.rid_RendsvcServiceNotRunning, "Service not running" },
            { ResourceID.rid_RendsvcServicePausing, "Pausing" },
            { ResourceID.rid_RendsvcServicePaused, "Paused" },
            { ResourceID.rid_RendsvcServiceError, "Service error" },
            { ResourceID.rid_RendsvcServiceUnknown, "Unknown" },
            { ResourceID.rid_dlg_StopJob, "Stop Job" },
            { ResourceID.rid_dlg_PauseJob, "Pause Job" },
            { ResourceID.rid_dlg_ResumeJob, "Resume Job" },
            { ResourceID.rid_prog_StopJob_N, "Stopping job {0}..." },
            { ResourceID.rid_prog_PauseJob_N, "Pausing job {0}..." },
            { ResourceID.rid_prog_ResumeJob_N, "Resuming job {0}..." },
            { ResourceID.rid_tbl_JobID, "Job ID" },
            { ResourceID.rid_tbl_JobName, "Job Name" },
            { ResourceID.rid_tbl_PWDataSource, "Data Source" },
            { ResourceID.rid_tbl_User, "User" },
            { ResourceID.rid_tbl_StartTime, "Start Time" },
            { ResourceID.rid_tbl_Duration, "Duration" },
            { ResourceID.rid_tbl_NumDocs, "Documents" },
            { ResourceID.rid_tbl_NumDocsInProgress, "In Progress" },
            { ResourceID.rid_tbl_NumDocsSuccess, "Succeeded" },
            { ResourceID.rid_tbl_NumDocsFailure, "Failed" },
            { ResourceID.rid_tbl_Querying, "Querying..." },
            { ResourceID.rid_tbl_JobDataStatus_Creating, "Creating" },
            { ResourceID.rid_tbl_JobDataStatus_Setup, "Processing" }
        };

        public static string GetResourceString(ResourceID id)
        {
            return s_strings[id];
        }
    }
}
