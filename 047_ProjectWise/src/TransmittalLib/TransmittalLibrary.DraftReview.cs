/*
 * Thin wrappers over WsgClient.Operations for the issuing and review workflow. Each one splits a
 * PackageId into its BentleyConnectKey and Id and forwards them.
 */
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        public ICollection<TaskInformation> CheckIssuingStatus(PackageId transmittalUri)
        {
            // The service's task list is returned unchanged.
            var res = WsgClient.Operations.CheckIssuingStatus(transmittalUri.BentleyConnectKey, transmittalUri.Id);
            return res;
        }


        /// <summary>
        /// The review goes to the participant given by participantIdGuid, with the comment
        /// attached.
        /// </summary>
        public void SendDraftForReview(PackageId transmittalUri, System.Guid participantIdGuid, string comment)
        {
            WsgClient.Operations.SendForReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, participantIdGuid, comment);
        }

        public void RejectReviewedDraft(PackageId transmittalUri, string comment)
        {
            WsgClient.Operations.RejectReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, comment);
        }
    }
}
