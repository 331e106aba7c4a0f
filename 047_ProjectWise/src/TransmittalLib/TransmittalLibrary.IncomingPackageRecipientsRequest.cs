/*
 * Builds a get-all request for the incoming recipients of one transmittal package and returns it
 * to the caller as an IGetAllRequestMessage. The request comes from the repository's
 * IncomingPackageRecipients set and takes three inputs: the package's BentleyConnectKey, a lambda
 * that maps each recipient to an anonymous object of its related records, and a predicate that
 * matches recipients by transmittal id. The related records nest four levels deep: recipient, its
 * responses, each response's additional reviews, and the files under both. The method is static,
 * holds no state of its own, and does nothing beyond passing these three arguments to
 * GetAllRequest.
 */
using System.Linq;
using System.Linq.Expressions;
using System.IO;
using BRIRIBEX.Model.Transmittal;
using Bentley.Utilities;
using Bentley.Collections;
using BTSTypes;
using BTS.Types;
using Connect = Bentley.ConnectSimpleSoftware.Client.API;
using BTS.Exceptions;
using BTS.Utilities;
using BTS.Security.AccessControl;
using Newtonsoft.Json;
using Microsoft.WindowsAzure.Storage.Blob;
using BTS.Storage;
using BRIRIBEX.Model.Enum;
using WSGSharp;
using ProjectWise.Managed.HFS;
using BTS.Distribution.Http.Client;
using ProjectWise.Managed.Kraken;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Both parts of PackageId are used: BentleyConnectKey is passed as the first argument,
        /// while Id feeds the filter. For a package whose Id is 42, only recipients with
        /// x.Transmittal.Id == 42 match, even if other recipients share the same key. repo and
        /// packageId are dereferenced before GetAllRequest is reached, so a null for either throws
        /// a NullReferenceException at this call. The shape keeps the recipient itself as pr and
        /// lists ProjectParticipant, its Account, that account's Owner, and the participant's
        /// Project as separate members, so each link of that chain is named in the shape. Anything
        /// not listed in the shape, such as other properties of Project or Owner, is not named
        /// here.
        /// </summary>
        public static IGetAllRequestMessage<IncomingPackageRecipient> GetIncomingPackageRecipientsRequest(Repository repo, PackageId packageId) => repo.IncomingPackageRecipients.GetAllRequest(
                                                                                                                                                                                        packageId.BentleyConnectKey,
                                                                                                                                                                                        pr => new
                                                                                                                                                                                        {
                                                                                                                                                                                            pr = pr,
                                                                                                                                                                                            Responses = from r in pr.Responses
                                                                                                                                                                                                        select new
                                                                                                                                                                                                        {
                                                                                                                                                                                                            // Each response keeps the response object as r, plus
                                                                                                                                                                                                            // PackageItem.Id copied out as Id, so the caller can
                                                                                                                                                                                                            // match a response to its package item by id alone.
                                                                                                                                                                                                            // Responses, Additional and Files are query
                                                                                                                                                                                                            // expressions over the entity collections, so they
                                                                                                                                                                                                            // are built from the data the request returns and
                                                                                                                                                                                                            // not from anything held in this class.
                                                                                                                                                                                                            r = r,
                                                                                                                                                                                                            Id = r.PackageItem.Id,
                                                                                                                                                                                                            Additional = from ar in r.AdditionalReviews
                                                                                                                                                                                                                         select new
                                                                                                                                                                                                                         {
                                                                                                                                                                                                                             // For each additional review under a response, the
                                                                                                                                                                                                                             // shape keeps the review as ar, its own
                                                                                                                                                                                                                             // ResponseType, its files, and the Account reached
                                                                                                                                                                                                                             // through Recipient.ProjectParticipant.Account. That
                                                                                                                                                                                                                             // account belongs to the review's recipient, which
                                                                                                                                                                                                                             // is a separate path from the top-level Account
                                                                                                                                                                                                                             // member taken from pr.ProjectParticipant.
                                                                                                                                                                                                                             ar = ar,
                                                                                                                                                                                                                             ResponseType = ar.ResponseType,
                                                                                                                                                                                                                             Files = from f in ar.Files
                                                                                                                                                                                                                                     select new
                                                                                                                                                                                                                                     {
                                                                                                                                                                                                                                         // Files attached to an additional review carry only
                                                                                                                                                                                                                                         // the link object f and its File, with no
                                                                                                                                                                                                                                         // ExternalId. This differs from the response files
                                                                                                                                                                                                                                         // below, so code that reads ExternalId must take it
                                                                                                                                                                                                                                         // from a response file, not from a review file.
                                                                                                                                                                                                                                         f = f,
                                                                                                                                                                                                                                         File = f.File

                                                                                                                                                                                                                                     },
                                                                                                                                                                                                                             Account = ar.Recipient.ProjectParticipant.Account
                                                                                                                                                                                                                         },
                                                                                                                                                                                                            ResponseType = r.ResponseType,
                                                                                                                                                                                                            Files = from f in r.Files
                                                                                                                                                                                                                    select new
                                                                                                                                                                                                                    {
                                                                                                                                                                                                                        // Files attached directly to a response carry the
                                                                                                                                                                                                                        // link f, its File, and also ExternalId from the
                                                                                                                                                                                                                        // link object. This is the only place in the shape
                                                                                                                                                                                                                        // where ExternalId appears, so adding it to review
                                                                                                                                                                                                                        // files would mean extending the Files member under
                                                                                                                                                                                                                        // Additional in the same way.
                                                                                                                                                                                                                        f = f,
                                                                                                                                                                                                                        File = f.File,
                                                                                                                                                                                                                        ExternalId = f.ExternalId
                                                                                                                                                                                                                    }
                                                                                                                                                                                                        },
                                                                                                                                                                                            ProjectParticipant = pr.ProjectParticipant,
                                                                                                                                                                                            Account = pr.ProjectParticipant.Account,
                                                                                                                                                                                            Owner = pr.ProjectParticipant.Account.Owner,
                                                                                                                                                                                            Project = pr.ProjectParticipant.Project
                                                                                                                                                                                        },
                                                                                                                                                                        x => x.Transmittal.Id == packageId.Id);
    }
}
