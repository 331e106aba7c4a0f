/*
 * Builds, without executing it, a service request that lists a package's outgoing recipients along
 * with their project link, link invite, responses and response files, down to the file bindings.
 */
namespace TransmittalLib
{
    using System.Linq;
    using System.Linq.Expressions;
    using BRIRIBEX.Model.Enum;
    using BTSTypes;
    using BtsAudit;
    using WSGSharp;

    public partial class TransmittalLibrary
    {
        #region Singleton
        private static TransmittalLibrary Instance;
        #endregion

        #region Requests

        /// <summary>
        /// Build an IWsgRequest to return the OutgoingPackageRecipients for a packageId
        /// </summary>
        /// <param name="packageId">the packageId to get outgoing package recipients for</param>
        /// <returns>the IWsgRequest</returns>
        public static IGetAllRequestMessage<OutgoingPackageRecipient> GetOutgoingPackageRecipientsRequest(Repository repo, PackageId packageId)
        {
            // The select expression names the related entities to expand. The filter keeps
            // recipients whose Transmittal.Id equals packageId.Id, and the repository key comes
            // from BentleyConnectKey.
            return repo.OutgoingPackageRecipients.GetAllRequest(packageId.BentleyConnectKey,
                pr => new
                {
                    pr,
                    pr.ProjectLinkInvite,
                    pr.ProjectLink,
                    Responses = pr.Responses.Select(r => new
                        {
                            r,
                            r.PackageItem.Id,
                            r.ResponseType,
                            Files = r.Files.Select(f => new
                                {
                                    f,
                                    f.File,
                                    f.File.Bindings
                                })
                        })
                },
                x => x.Transmittal.Id == packageId.Id, 0u, 0u);
        }

        #endregion
    }
}
