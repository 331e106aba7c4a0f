/*
 * Builds a WSG get-all request for the recipients of one incoming package, scoped to the package's
 * Connect project, but does not run it; the caller executes it and reads the typed recipients.
 */
using System.Linq;
using System.Net.Http;
using BTSTypes;
using Newtonsoft.Json.Linq;
using WSGSharp;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        private static IGetAllRequestMessage<IncomingPackageRecipient> GetIncomingPackageRecipientsRequest(Repository repo, PackageId packageId)
        {
            // The first lambda names the related data wanted for each recipient: each response's
            // item id, additional reviews with their files and reviewer, the response's files with
            // external ids, the participant's user info and project, and the delegate's id. The
            // last lambda keeps only recipients of the package's transmittal.
            return repo.IncomingPackageRecipients.GetAllRequest(
                packageId.BentleyConnectKey,
                pr => new
                {
                    pr,
                    Responses = pr.Responses.Select(r => new
                    {
                        r,
                        Id = r.PackageItem.Id,
                        Additional = r.AdditionalReviews.Select(ar => new
                        {
                            ar,
                            ar.ResponseType,
                            Files = ar.Files.Select(f => new
                            {
                                f,
                                f.File,
                            }),
                            ar.Recipient.Id,
                            ar.Recipient.ProjectParticipant.UserInfo,
                        }),
                        r.ResponseType,
                        Files = r.Files.Select(f => new
                        {
                            f,
                            f.File,
                            f.ExternalId,
                        }),
                    }),
                    pr.ProjectParticipant,
                    pr.ProjectParticipant.UserInfo,
                    pr.ProjectParticipant.Project,
                    pr.DelegatedTo.Id
                },
                x => x.Transmittal.Id == packageId.Id);
        }
    }
}
