/*
 * Loads the outgoing package recipients of one draft transmittal from the repository, together
 * with the related data each one carries: user info, additional reviewers, project link and
 * invite, and responses with their files and file bindings. A single GetAll call receives the
 * connect key, a projection that names what is read, and a filter on the transmittal id.
 */
using System.Collections.Generic;
using System.Linq;
using BTSTypes;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.Connection.PackageData
{
    public static partial class DraftTransmittal
    {
        /// <summary>
        /// Returns recipient entities, not the anonymous shapes the projection builds. Both fields
        /// of the PackageId are used: BentleyConnectKey goes to the call and Id goes to the filter.
        /// </summary>
        private static IEnumerable<OutgoingPackageRecipient> GetDraftPackageRecipients(
            Repository repo,
            PackageId id)
        {
            // Each level of the projection lists the object itself (pr, ProjectLink,
            // LinkedProjectInfo, ProjectLinkInvite, r, f) next to the members read from it. Nested
            // collections are projected with Select, down to the bindings of each response file,
            // so every level of the recipient graph appears in this one expression.
            var recipients = repo.OutgoingPackageRecipients.GetAll(
            id.BentleyConnectKey,
            pr => new
            {
                pr,
                pr.Id,
                pr.RecipientUri,
                pr.RecipientEmail,
                pr.RecipientRole,
                pr.RecipientRoleTitle,
                pr.IsAcknowledgeRequired,
                pr.IsResponseRequired,
                pr.AcknowledgedDate,
                pr.RespondedDate,
                pr.RejectedDate,
                pr.RejectReason,
                pr.Comment,
                pr.FromDxM,
                UserInfo = new
                {
                    pr.UserInfo.UserUri,
                    pr.UserInfo.Email,
                    pr.UserInfo.FirstName,
                    pr.UserInfo.LastName,
                    pr.UserInfo.OrganizationName,
                },
                AdditionalReviewers = pr.AdditionalReviewers.Select(ar => new
                {
                    ar.Id,
                    ar.AccountUri,
                    ar.ConsolidatorAccountUri,
                }),
                ProjectLink = new
                {
                    pr.ProjectLink,
                    pr.ProjectLink.Id,
                    pr.ProjectLink.IsEnabled,
                    pr.ProjectLink.InviteId,
                    pr.ProjectLink.LinkedProjectUri,
                    LinkedProjectInfo = new
                    {
                        pr.ProjectLink.LinkedProjectInfo,
                        pr.ProjectLink.LinkedProjectInfo.ProjectUri,
                        pr.ProjectLink.LinkedProjectInfo.Name,
                        pr.ProjectLink.LinkedProjectInfo.Code,
                        pr.ProjectLink.LinkedProjectInfo.OrganizationName,
                    },
                },
                ProjectLinkInvite = new
                {
                    pr.ProjectLinkInvite,
                    pr.ProjectLinkInvite.Id,
                    pr.ProjectLinkInvite.RecipientsEmail,
                    pr.ProjectLinkInvite.Resolution,
                },
                Responses = pr.Responses.Select(r => new
                {
                    r,
                    r.Id,
                    r.Comment,
                    r.CommitedDate,
                    PackageItem = new
                    {
                        r.PackageItem.Id,
                    },
                    ResponseType = new
                    {
                        r.ResponseType.Id,
                        r.ResponseType.Name,
                        r.ResponseType.SequenceNumber,
                        r.ResponseType.Type,
                    },
                    Files = r.Files.Select(f => new
                    {
                        f,
                        f.Id,
                        File = new
                        {
                            Id = f.File.Id,
                            Url = f.File.Url,
                            Name = f.File.Name,
                            Type = f.File.Type,
                            Size = f.File.Size,
                            Bindings = f.File.Bindings.Select(b => new
                            {
                                b.Id,
                                b.BindingType,
                                b.BindingUrl,
                                b.Revision,
                            }),
                        },
                    }),
                }),
            },
            pr => pr.Transmittal.Id == id.Id);

            // The result goes back exactly as GetAll returned it, with no further filtering or
            // ordering here.
            return recipients;
        }
    }
}
