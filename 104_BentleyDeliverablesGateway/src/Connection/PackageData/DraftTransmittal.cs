/*
 * Loads one draft outgoing package from a repository and returns it with its related items, user
 * references and recipients filled in. GetDraftPackage builds two single-item requests for the
 * same package key and id. One request asks for the package with its attributes, folders, items
 * and templates, and the other asks for its six user references. Both are sent in one multipart
 * call, and then recipients are fetched through GetDraftPackageRecipients. The three results are
 * merged onto the package object from the first response, and null is returned whenever any of the
 * three is null.
 */
using Newtonsoft.Json;
using System.Linq;
using System.Threading.Tasks;
using WSGSharp;

namespace Bentley.Deliverables.Gateway.Connection.PackageData
{
    public static partial class DraftTransmittal
    {
        /// <summary>
        /// Returns the merged package, or null when the package, its user data or its recipient
        /// list comes back null. logScope receives a trace line at each stage, and id supplies both
        /// the connection key and the package id used by the two requests and the recipients call.
        /// </summary>
        public static BTSTypes.OutgoingPackage GetDraftPackage(ILogContext logScope, BTSTypes.Repository repo, PackageId id)
        {
            logScope.Log("DraftTransmittal.GetDraftPackage. Creating requests.");

            // Parallel gets can be done to speed up execution time.
            logScope.Log("Client.OutgoingPackages.GetRequest ({0})", id);
            // This builder only returns a request message without sending it. Its response is read
            // after the multipart call below, so this line must stay before that call.
            var draftPackageRequest = GetDraftPackageRequest(repo, id);
            // Built against the same key and id as the package request, so both responses describe
            // one package and can be merged field by field further down.
            var draftPackageRelatedUserDataRequest = GetDraftPackageRelatedUserDataRequest(repo, id);
            logScope.Log("DraftTransmittal.GetDraftPackage. Executing requests.");
            // Both requests go out together in this one call, so their responses are read only
            // after this line. A new request that should share the batch must be added to this
            // array.
            repo.ExecuteMultipartRequest(new ICrudRequestMessage[] { draftPackageRequest, draftPackageRelatedUserDataRequest }, null);

            // Get draft transmittal package.
            var draftPackage = draftPackageRequest.GetResponseAsync().Result;

            // Query package recipients partial results and request full results.
            logScope.Log("DraftTransmittal.GetDraftPackage. Getting all package recipients.");
            // Recipients come from a separate call outside the multipart batch. Its result is only
            // null-checked and turned into an array below.
            var packageRecipients = GetDraftPackageRecipients(repo, id);

            // Get draft transmittal package user data.
            var packageRelatedUserData = draftPackageRelatedUserDataRequest.GetResponseAsync().Result;

            // All three parts are required: if any is null, nothing is merged and the caller gets
            // null instead of a partly filled package. For example, if the user data is null but
            // the package and recipients are present, the log reads False, True, False and the
            // method returns null.
            if (draftPackage == null || packageRelatedUserData == null || packageRecipients == null)
            {
                // Each placeholder receives a boolean, so the log line shows which of the three
                // parts came back null.
                logScope.Log(
                    string.Format(
                        "DraftTransmittal.GetDraftPackage. Some data was not retrieved correctly. package is null = {0}, packageRelatedUserData is null = {1}, packageRecipients is null = {2}.",
                        draftPackage == null,
                        packageRelatedUserData == null,
                        packageRecipients == null));
                return null; // if something was not retrieved correctly, return null
            }

            // Set package user related data and package recipients.
            logScope.Log("DraftTransmittal.GetDraftPackage. Combining results back into OutgoingPackage object");
            // The package request's projection does not name these six user references, so they
            // are copied from the second response. A new user field needs an entry in
            // GetDraftPackageRelatedUserDataRequest and a copy line here.
            draftPackage.CreatedBy = packageRelatedUserData.CreatedBy;
            draftPackage.LastModifiedBy = packageRelatedUserData.LastModifiedBy;
            draftPackage.SentForReviewBy = packageRelatedUserData.SentForReviewBy;
            draftPackage.SentForReviewTo = packageRelatedUserData.SentForReviewTo;
            draftPackage.IssuedBy = packageRelatedUserData.IssuedBy;
            draftPackage.RecalledBy = packageRelatedUserData.RecalledBy;
            // Recipients are stored as an array on the package. An empty sequence gives an empty
            // array, which passes the null check above.
            draftPackage.PackageRecipients = packageRecipients.ToArray();

            // The returned object is the first request's response, now carrying data from all
            // three sources.
            return draftPackage;
        }

        /// <summary>
        /// Builds, without sending, a request for the package itself. The anonymous object in the
        /// lambda lists the package x plus each related item and nested property to bring back. A
        /// Select over a collection stands for each of its elements, and nested anonymous objects
        /// reach one level further, such as each item's folder, origin file revision, file name,
        /// URL and bindings, or the parent of each folder.
        /// </summary>
        private static ISingleItemRequestMessage<BTSTypes.OutgoingPackage> GetDraftPackageRequest(BTSTypes.Repository repo, PackageId id)
        {
            // The draft with the related items that its readers use: its attributes, folders, items and their files,
            // the item attribute templates, the purpose and its responses, the distribution matrix row.
            return repo.OutgoingPackages.GetRequest(id.BentleyConnectKey, id.Id, x => new
            {
                x,
                Attributes = x.Attributes.Select(a => a),
                PackageItemAttributeTemplates = x.PackageItemAttributeTemplates.Select(t => t),
                PossibleResponses = x.PossibleResponses.Select(r => r),
                x.CoverLetterTemplate,
                PurposeTemplate = new { x.PurposeTemplate, x.PurposeTemplate.Name, Responses = x.PurposeTemplate.Responses.Select(r => r) },
                DxMatrixRow = new { x.DxMatrixRow, x.DxMatrixRow.Matrix.File.Name },
                Folders = x.Folders.Select(f => new { f, f.ParentFolder }),
                Items = x.Items.Select(i => new
                {
                    i,
                    i.Folder,
                    OriginFile = new { i.OriginFile, i.OriginFile.Revision },
                    File = new { i.File, i.File.Name, i.File.Url, Bindings = i.File.Bindings.Select(b => b) },
                    Attributes = i.Attributes.Select(a => new { a, a.PackageItemAttributeTemplate }),
                }),
            });
        }

        /// <summary>
        /// Builds a second request for the same package that names only its six user references.
        /// Each reference comes with its id, role, role title, permission flags, active flag,
        /// account email and URI, and a nested user info block with URI, email, first and last name
        /// and organization. The six properties of its response are what GetDraftPackage copies
        /// onto the package from the first request.
        /// </summary>
        private static ISingleItemRequestMessage<BTSTypes.OutgoingPackage> GetDraftPackageRelatedUserDataRequest(BTSTypes.Repository repo, PackageId id)
        {
            // Each block first names the user reference itself and then the properties and nested
            // user info to fill on it. A property left out here would stay unset on the merged
            // package, because the package request does not ask for these references.
            return repo.OutgoingPackages.GetRequest(id.BentleyConnectKey, id.Id, x => new
            {
                // Package UserInfo
                CreatedBy = new
                {
                    CreatedBy = x.CreatedBy,
                    Id = x.CreatedBy.Id,
                    Role = x.CreatedBy.Role,
                    RoleTitle = x.CreatedBy.RoleTitle,
                    CanIssue = x.CreatedBy.CanIssue,
                    CanReceive = x.CreatedBy.CanReceive,
                    CanReview = x.CreatedBy.CanReview,
                    CanReviewAnswer = x.CreatedBy.CanReviewAnswer,
                    IsActive = x.CreatedBy.IsActive,
                    AccountEmail = x.CreatedBy.AccountEmail,
                    AccountUri = x.CreatedBy.AccountUri,
                    UserInfo = new
                    {
                        UserUri = x.CreatedBy.UserInfo.UserUri,
                        Email = x.CreatedBy.UserInfo.Email,
                        FirstName = x.CreatedBy.UserInfo.FirstName,
                        LastName = x.CreatedBy.UserInfo.LastName,
                        OrganizationName = x.CreatedBy.UserInfo.OrganizationName,
                    }
                },

                LastModifiedBy = new
                {
                    LastModifiedBy = x.LastModifiedBy,
                    Id = x.LastModifiedBy.Id,
                    Role = x.LastModifiedBy.Role,
                    RoleTitle = x.LastModifiedBy.RoleTitle,
                    CanIssue = x.LastModifiedBy.CanIssue,
                    CanReceive = x.LastModifiedBy.CanReceive,
                    CanReview = x.LastModifiedBy.CanReview,
                    CanReviewAnswer = x.LastModifiedBy.CanReviewAnswer,
                    IsActive = x.LastModifiedBy.IsActive,
                    AccountEmail = x.LastModifiedBy.AccountEmail,
                    AccountUri = x.LastModifiedBy.AccountUri,
                    UserInfo = new
                    {
                        UserUri = x.LastModifiedBy.UserInfo.UserUri,
                        Email = x.LastModifiedBy.UserInfo.Email,
                        FirstName = x.LastModifiedBy.UserInfo.FirstName,
                        LastName = x.LastModifiedBy.UserInfo.LastName,
                        OrganizationName = x.LastModifiedBy.UserInfo.OrganizationName,
                    }
                },

                SentForReviewBy = new
                {
                    SentForReviewBy = x.SentForReviewBy,
                    Id = x.SentForReviewBy.Id,
                    Role = x.SentForReviewBy.Role,
                    RoleTitle = x.SentForReviewBy.RoleTitle,
                    CanIssue = x.SentForReviewBy.CanIssue,
                    CanReceive = x.SentForReviewBy.CanReceive,
                    CanReview = x.SentForReviewBy.CanReview,
                    CanReviewAnswer = x.SentForReviewBy.CanReviewAnswer,
                    IsActive = x.SentForReviewBy.IsActive,
                    AccountEmail = x.SentForReviewBy.AccountEmail,
                    AccountUri = x.SentForReviewBy.AccountUri,
                    UserInfo = new
                    {
                        UserInfo = x.SentForReviewBy.UserInfo,
                        UserUri = x.SentForReviewBy.UserInfo.UserUri,
                        Email = x.SentForReviewBy.UserInfo.Email,
                        FirstName = x.SentForReviewBy.UserInfo.FirstName,
                        LastName = x.SentForReviewBy.UserInfo.LastName,
                        OrganizationName = x.SentForReviewBy.UserInfo.OrganizationName,
                    }
                },

                SentForReviewTo = new
                {
                    SentForReviewTo = x.SentForReviewTo,
                    Id = x.SentForReviewTo.Id,
                    Role = x.SentForReviewTo.Role,
                    RoleTitle = x.SentForReviewTo.RoleTitle,
                    CanIssue = x.SentForReviewTo.CanIssue,
                    CanReceive = x.SentForReviewTo.CanReceive,
                    CanReview = x.SentForReviewTo.CanReview,
                    CanReviewAnswer = x.SentForReviewTo.CanReviewAnswer,
                    IsActive = x.SentForReviewTo.IsActive,
                    AccountEmail = x.SentForReviewTo.AccountEmail,
                    AccountUri = x.SentForReviewTo.AccountUri,
                    UserInfo = new
                    {
                        UserInfo = x.SentForReviewTo.UserInfo,
                        UserUri = x.SentForReviewTo.UserInfo.UserUri,
                        Email = x.SentForReviewTo.UserInfo.Email,
                        FirstName = x.SentForReviewTo.UserInfo.FirstName,
                        LastName = x.SentForReviewTo.UserInfo.LastName,
                        OrganizationName = x.SentForReviewTo.UserInfo.OrganizationName,
                    }
                },

                IssuedBy = new
                {
                    IssuedBy = x.IssuedBy,
                    Id = x.IssuedBy.Id,
                    Role = x.IssuedBy.Role,
                    RoleTitle = x.IssuedBy.RoleTitle,
                    CanIssue = x.IssuedBy.CanIssue,
                    CanReceive = x.IssuedBy.CanReceive,
                    CanReview = x.IssuedBy.CanReview,
                    CanReviewAnswer = x.IssuedBy.CanReviewAnswer,
                    IsActive = x.IssuedBy.IsActive,
                    AccountEmail = x.IssuedBy.AccountEmail,
                    AccountUri = x.IssuedBy.AccountUri,
                    UserInfo = new
                    {
                        UserInfo = x.IssuedBy.UserInfo,
                        UserUri = x.IssuedBy.UserInfo.UserUri,
                        Email = x.IssuedBy.UserInfo.Email,
                        FirstName = x.IssuedBy.UserInfo.FirstName,
                        LastName = x.IssuedBy.UserInfo.LastName,
                        OrganizationName = x.IssuedBy.UserInfo.OrganizationName
                    }
                },

                RecalledBy = new
                {
                    RecalledBy = x.RecalledBy,
                    Id = x.RecalledBy.Id,
                    Role = x.RecalledBy.Role,
                    RoleTitle = x.RecalledBy.RoleTitle,
                    CanIssue = x.RecalledBy.CanIssue,
                    CanReceive = x.RecalledBy.CanReceive,
                    CanReview = x.RecalledBy.CanReview,
                    CanReviewAnswer = x.RecalledBy.CanReviewAnswer,
                    IsActive = x.RecalledBy.IsActive,
                    AccountEmail = x.RecalledBy.AccountEmail,
                    AccountUri = x.RecalledBy.AccountUri,
                    UserInfo = new
                    {
                        UserInfo = x.RecalledBy.UserInfo,
                        UserUri = x.RecalledBy.UserInfo.UserUri,
                        Email = x.RecalledBy.UserInfo.Email,
                        FirstName = x.RecalledBy.UserInfo.FirstName,
                        LastName = x.RecalledBy.UserInfo.LastName,
                        OrganizationName = x.RecalledBy.UserInfo.OrganizationName
                    }
                }
            });
        }
    }
}
