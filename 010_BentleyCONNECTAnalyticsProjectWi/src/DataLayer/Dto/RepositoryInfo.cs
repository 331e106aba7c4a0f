/*
 * Carries a snapshot of repository state: its id, the current revision number, the current time
 * and the database's time zone. All four values are set only by the constructor and are read-only
 * to other code.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    internal class RepositoryInfo
    {
        public RepositoryInfo(Guid repositoryId, UtcDateTime currentTime, ulong currentRevision, TimeZoneInfo dbTimeZone)
        {
            DbTimeZone = dbTimeZone;
            CurrentRevision = currentRevision;
            CurrentTime = currentTime;
            RepositoryId = repositoryId;
        }

        public Guid RepositoryId { get; private set; }
        public ulong CurrentRevision { get; private set; }
        public UtcDateTime CurrentTime { get; private set; }
        public TimeZoneInfo DbTimeZone { get; private set; }
    }
}
