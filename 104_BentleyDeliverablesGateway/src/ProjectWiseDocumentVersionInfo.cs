using System;
using Bentley.Deliverables.Common.Tracing;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using ProjectWise.Managed.API;

namespace Bentley.Deliverables.Gateway
{
    public class ProjectWiseDocumentVersionInfo
    {
        public Guid DocumentGuid;
        public Guid OriginalGuid;
        public int VersionSequence;
    }
}
