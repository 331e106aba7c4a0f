/*
 * Builds, without sending, a get-all request for the incoming recipients of one transmittal
 * package in the given repository. The request is scoped by the package's BentleyConnectKey and
 * filtered to recipients whose transmittal Id matches the package Id. Its projection pulls in, for
 * each recipient, the nested responses with their package items, files and additional reviews,
 * plus participant, user info, project and delegate.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed
{
    using System.IO;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Web;
    using System.Xml.Serialization;
    using Bentley.Bts.Utilities.AsyncBridge;
    using Bentley.Connect.Client;
    using Eb.Wsg.RelyingParty.Security.Client;
    using Microsoft.WindowsAzure.Storage;
    using Microsoft.WindowsAzure.Storage.Auth;
    using Microsoft.WindowsAzure.Storage.Blob;
    using Microsoft.WindowsAzure.Storage.RetryPolicies;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using ProjectWise.Deliverables.Management.Client.Managed;
    using ProjectWise.Deliverables.Management.Client.Managed.Generated.Server;
    using ProjectWise.Deliverables.Management.Client.Managed.Generated.Server.Connect;
    using WSGSharp;
    using Models = ProjectWise.Deliverables.Management.Client.Managed.Generated.Server.Models;

    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Static and stateless, so the caller owns the returned message and decides when to run
        /// it.
        /// </summary>
        private static IGetAllRequestMessage<BTSTypes.IncomingPackageRecipient> GetIncomingPackageRecipientsRequest(BTSTypes.Repository repo, PackageId packageId)
        {
            // The anonymous shape names each related value carried with a recipient, down to
            // additional reviews' recipients and files; the filter keeps only recipients whose
            // Transmittal.Id equals packageId.Id.
            return repo.IncomingPackageRecipients.GetAllRequest(packageId.BentleyConnectKey, pr =>
            new
            {
                pr,
                Responses = pr.Responses.Select(r =>
                new
                {
                    r,
                    Id = r.PackageItem.Id,
                    Additional = r.AdditionalReviews.Select(ar => new
                    {
                        ar,
                        ResponseType = ar.ResponseType,
                        Files = ar.Files.Select(f => new { f, File = f.File }),
                        Id = ar.Recipient.Id,
                        UserInfo = ar.Recipient.ProjectParticipant.UserInfo
                    }),
                    ResponseType = r.ResponseType,
                    Files = r.Files.Select(f => new { f, File = f.File, ExternalId = f.ExternalId })
                }),
                ProjectParticipant = pr.ProjectParticipant,
                UserInfo = pr.ProjectParticipant.UserInfo,
                Project = pr.ProjectParticipant.Project,
                Id = pr.DelegatedTo.Id
            }, x => x.Transmittal.Id == packageId.Id, 0, 0);
        }
    }
}
