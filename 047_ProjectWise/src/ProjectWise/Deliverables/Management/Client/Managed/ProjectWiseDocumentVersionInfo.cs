/*
 * Plain data holder: two document Guids and an integer version sequence, all public fields.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public class ProjectWiseDocumentVersionInfo
    {
        public Guid DocumentGuid;
        public Guid OriginalGuid;
        public int VersionSequence;
    }
}
