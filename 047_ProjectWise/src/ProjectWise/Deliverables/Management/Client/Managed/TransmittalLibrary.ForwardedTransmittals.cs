/*
 * Looks up the packages forwarded from one transmittal and returns them as forwarded-transmittal
 * info records, keeping only those that have been issued.
 */
using System.Linq;
using BTSTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
	public partial class TransmittalLibrary
    {
        public TransmittalTypes.PWForwardedTrInfo[] GetForwardedTrsFromSubmittal(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.OutgoingPackages.GetAll ({0})", transmittalUri);
            // The query is scoped by the transmittal's connect key, and the filter keeps packages
            // whose ForwardedFromPackage id matches the transmittal's id. The projection names
            // each field to fetch, including the issuer's name and email and each recipient's
            // project link, invite resolution and response types, so these values are available to
            // the conversion below.
            var packages = m_wsgClient.OutgoingPackages.GetAll(transmittalUri.BentleyConnectKey,
                    p => new
                    {
                        p,
                        p.Name,
                        p.Id,
                        p.AcknowledgeDueDate,
                        p.ResponseDueDate,
                        p.IssuedDate,
                        p.IssueStatus,
                        p.PurposeName,
                        p.ReviewState,
                        IssuedBy = new { Account = new { p.IssuedBy.UserInfo.Email, p.IssuedBy.UserInfo.FirstName, p.IssuedBy.UserInfo.LastName } },
                        PackageRecipients = p.PackageRecipients.Select(pr => new { pr, pr.ProjectLink, pr.ProjectLinkInvite, pr.ProjectLinkInvite.Resolution, Responses = pr.Responses.Select(r => new { r.ResponseType }) }),
                        p.ResponseDueReminderDaysCount,
                        p.AcknowledgeDueReminderDaysCount,
                        p.ForwardedResponsesConsolidationInfos,
                        p.Code,
                        p.IsResponseRequired,
                    },
                x => x.ForwardedFromPackage.Id == transmittalUri.Id);

            // The issue-status filter runs on the fetched results, so forwarded packages not yet
            // issued are dropped. The same connect key is passed to the conversion.
            return TransmittalTypes.PWForwardedTrInfo.From(transmittalUri.BentleyConnectKey, packages.Where(p => ProjectInfoTranslator.HasBeenIssued(p.IssueStatus))).ToArray();
        }
	}
}
