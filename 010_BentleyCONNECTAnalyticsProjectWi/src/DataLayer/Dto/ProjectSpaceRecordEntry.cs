/*
 * Pairs a project space Guid with a UTC update time; both values are set only by the constructor
 * and are read-only to other code.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    public class ProjectSpaceRecordEntry
    {
        public ProjectSpaceRecordEntry(Guid projectSpaceGuid, UtcDateTime updateTime)
        {
            ProjectSpaceGuid = projectSpaceGuid;
            UpdateTime = updateTime;
        }

        public Guid ProjectSpaceGuid { get; private set; }
        public UtcDateTime UpdateTime { get; private set; }
    }
}
