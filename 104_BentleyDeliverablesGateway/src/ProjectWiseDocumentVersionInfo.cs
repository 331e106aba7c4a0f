/*
 * Plain record pairing a document Guid with its original Guid and a version sequence number.
 */
using System;
using Bentley.Deliverables.Gateway.TransmittalTypes;

namespace Bentley.Deliverables.Gateway
{
    public class ProjectWiseDocumentVersionInfo
    {
        public Guid DocumentGuid;
        public Guid OriginalGuid;
        public int VersionSequence;
    }
}
