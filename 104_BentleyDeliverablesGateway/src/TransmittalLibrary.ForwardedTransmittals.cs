/*
 * Lists the outgoing transmittals that were forwarded from a given submittal and have been issued,
 * for display as PWForwardedTrInfo entries. One GetAll call loads each package with its dates,
 * status, purpose, review state, issuer account, recipients with project links, invite resolution
 * and response types, reminder counts, consolidation info, code and response flag. Packages are
 * matched by ForwardedFromPackage.Id. ProjectInfoTranslator.HasBeenIssued then drops the ones not
 * yet issued, and the rest are converted together.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using BTSTypes;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Helpers;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

#nullable enable

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        public PWForwardedTrInfo[] GetForwardedTrsFromSubmittal(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.OutgoingPackages.GetAll ({0})", transmittalUri);
            // The selector lists every field the conversion reads; a field left out of it is not
            // loaded with the package. The Where clause runs on the returned items, after the
            // forwarded-from predicate has been applied.
            var transmittals = m_wsgClient.OutgoingPackages.GetAll(
                    transmittalUri.BentleyConnectKey,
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
                        IssuedBy = new
                        {
                            Account = new
                            {
                                p.IssuedBy.UserInfo.Email,
                                p.IssuedBy.UserInfo.FirstName,
                                p.IssuedBy.UserInfo.LastName
                            }
                        },
                        PackageRecipients = p.PackageRecipients.Select(pr => new
                        {
                            pr,
                            pr.ProjectLink,
                            pr.ProjectLinkInvite,
                            pr.ProjectLinkInvite.Resolution,
                            Responses = pr.Responses.Select(r => new { r.ResponseType })
                        }),
                        p.ResponseDueReminderDaysCount,
                        p.AcknowledgeDueReminderDaysCount,
                        p.ForwardedResponsesConsolidationInfos,
                        p.Code,
                        p.IsResponseRequired
                    },
                    x => x.ForwardedFromPackage.Id == transmittalUri.Id)
                .Where(p => Helpers.ProjectInfoTranslator.HasBeenIssued(p.IssueStatus));
            // All filtered packages are converted in one call together with the project key, and
            // the result is copied to an array.
            var result = PWForwardedTrInfo.From(transmittalUri.BentleyConnectKey, transmittals);
            return result.ToArray();
        }
    }
}
