using System;

namespace Bentley.Deliverables.Gateway.RefHealing
{
    /// <summary>
    /// Interface used to decide whether the location of a reference attachment of an exported document must be
    /// updated, and to give its new file location.
    /// </summary>
    public interface IReferenceUpdateContext
    {
        void OnConfirmNeedToUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref bool needUpdate);

        void OnUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref string path);
    }
}
