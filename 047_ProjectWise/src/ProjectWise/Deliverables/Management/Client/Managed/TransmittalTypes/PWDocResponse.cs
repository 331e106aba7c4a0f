/*
 * Converts transmittal response records from several service shapes into flat PWDocResponse
 * objects with the responder's email, project, response type, dates, additional reviews and file
 * attachments. Incoming responses arrive either as full package recipients or as item records with
 * recipient and response-name lookups. Advisory recipients get a due date from their additional
 * reviews, and responses with no matching review are dropped. Outgoing responses go through one
 * shared converter, and recipients whose link was removed or declined yield null, which the
 * collection methods filter out. A final helper groups converted responses by user email.
 */
using System.Collections.Generic;
using System.Linq;
using System;
using BTSTypes.Operation.GetIncomingPackage;
using System.Text.RegularExpressions;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    /// <summary>
    /// One response by one recipient to one package item, shaped for the client; the static
    /// converters below are the only places shown that fill it.
    /// </summary>
    public class PWDocResponse
    {
        public string EbPersonUri;
        public Guid EbTransmittalId;
        public string ProjectName;
        public string PersonEmail;
        /// <summary>
        /// Null when the source response has no response type, which only the ItemInfo-based
        /// incoming converter allows.
        /// </summary>
        public TransmittalResponse Response;
        /// <summary>
        /// Taken from the response's committed date, so it stays null until the response is
        /// committed.
        /// </summary>
        public DateTime? ResponseDate;
        /// <summary>
        /// Set only for advisory recipients on incoming responses; outgoing conversions always
        /// leave it null.
        /// </summary>
        public DateTime? DueDate;
        public string Comment;
        /// <summary>
        /// Null rather than empty when the source response has no file list.
        /// </summary>
        public PWResponseAttachment[] Attachments;
        public Guid PackageItemId;
        public Guid ResponseId;
        public Guid RecipientId;
        /// <summary>
        /// Left unset, and so null, by the outgoing converters.
        /// </summary>
        public IEnumerable<PWDocResponseAdditionalReview> AdditionalReviews;

        internal static IEnumerable<PWDocResponse> ConvertIncomingResponses(BTSTypes.IncomingPackageRecipient recipient, IDictionary<System.Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc)
        {
            // Read once, outside the projection, and shared by every response and its additional
            // reviews.
            string userEmail = recipient.ProjectParticipant.UserInfo.Email;

            IEnumerable<BTSTypes.IncomingPackageItemResponse> responses = recipient.Responses;
            // Filter out non-responded advisories
            if (recipient.IsAdvisoryRecipient && !recipient.IsDelegate)
                responses = responses.Where(r => 
                    additionalReviewsByDoc.TryGetValue(r.PackageItem.Id, out ICollection<PWDocResponseAdditionalReview> reviewCol) 
                    && reviewCol.Any(rev => rev.RecipientId == recipient.Id));

            // The result is a deferred LINQ sequence, so each enumeration builds new PWDocResponse
            // objects; callers who need stable instances should materialize it.
            return responses.Select(resp => {
                var parsedResponse = new PWDocResponse()
                {
                    Comment = resp.Comment,
                    PersonEmail = userEmail,
                    DueDate = recipient.IsAdvisoryRecipient ? GetAdvisoryResponseDueDate(resp, additionalReviewsByDoc, recipient.Id) : null,
                    PackageItemId = resp.PackageItem.Id,
                    ResponseId = resp.Id,
                    RecipientId = recipient.Id,
                    ProjectName = recipient.ProjectParticipant.Project == null ? null : recipient.ProjectParticipant.Project.Name,
                    Response = new TransmittalResponse()
                    {
                        Id = resp.ResponseType.Id,
                        Name = resp.ResponseType.Name,
                        Type = resp.ResponseType.Type.ToPWResponseType(),
                        SequenceNumber = resp.ResponseType.SequenceNumber
                    },
                    ResponseDate = resp.CommitedDate,
                    AdditionalReviews = PWDocResponseAdditionalReview.CreateAdditionalReviewInstances(resp, additionalReviewsByDoc, userEmail),
                    Attachments = resp.Files == null 
                        ? null 
                        : resp.Files.Select(f => new PWResponseAttachment()
                            {
                                PWAttachmentGuid = f.ExternalId.GetPWDocId(),
                                PwSequenceNo = f.File.Revision.GetPWDocSequence(),
                                FileId = f.Id,
                                FileInstanceId = f.File.Id,
                                FileName = f.File.Name,
                                TransmittalDocUri = new Uri(f.File.Url),
                                FileType = f.File.GetFileType(),
                                Size = f.File.Size
                            }).ToArray()
                };
                // Unlike the ItemInfo path, this conversion never returns null, because advisory
                // filtering already happened on the source sequence.
                return parsedResponse;
            });
        }

        internal static IEnumerable<PWDocResponse> ConvertIncomingResponses(ItemInfo packageItem, 
            IDictionary<Guid, IncomingRecipientInfo> recipients, 
            IDictionary<Guid, string> possibleResponses)
        {
            // Map responses to additional reviewers
            IEnumerable<PWDocResponseAdditionalReview> additionalReviewers = PWDocResponseAdditionalReview.CollectAdditionalReviews(packageItem, recipients, possibleResponses);
            
            // Responses from recipients absent from the map are skipped here, so the throw in
            // ConvertIncomingResponse cannot fire on this path.
            List<PWDocResponse> responses = packageItem.Responses
                .Where(r => recipients.ContainsKey(r.RecipientId))
                .Select(r => {
                    // Returns null for an advisory recipient without a live additional review, and
                    // the Where below removes those.
                    PWDocResponse response = PWDocResponse.ConvertIncomingResponse(packageItem, r, recipients, additionalReviewers, possibleResponses);

                    return response;
                })
                .Where(s => null != s)
                .ToList();

            // Materialized as a list, so the conversion runs once, unlike the deferred
            // recipient-based overload.
            return responses;
        }

        internal static PWDocResponse ConvertIncomingResponse(ItemInfo packageItem, 
            ResponseInfo response, 
            IDictionary<Guid, IncomingRecipientInfo> recipients,
            IEnumerable<PWDocResponseAdditionalReview> additionalReviews,
            IDictionary<Guid, string> possibleResponses)
        {
            // Callers that pass a response whose recipient is not in the map get an exception
            // instead of a skipped result.
            if (!recipients.ContainsKey(response.RecipientId))
                throw new InvalidOperationException("No recipient associated with response");
            IncomingRecipientInfo recipient = recipients[response.RecipientId];

            string userEmail = recipient.PersonEmail;
            DateTime? dueDate = null;
            // If the recipient is an advisory one, take the earliest due date of its additional reviews
            if (recipient.IsAdvisoryRecipient)
            {
                // Scans the additional reviews of every response on the item, not just this one,
                // so an advisory recipient's due date can come from a review attached to another
                // recipient's response. OrderBy runs before FirstOrDefault, so the first
                // non-deleted match is the one with the earliest due date.
                var additionalReview = packageItem.Responses.SelectMany(r => r.AdditionalReviews)
                    .OrderBy(r => r.ResponseDueDate)
                    .FirstOrDefault(r => !r.IsDeleted && r.RecipientId == recipient.Id);
                // With no live review the advisory recipient has nothing to answer, so the caller
                // gets null and drops the response.
                if (additionalReview != null)
                    dueDate = additionalReview.ResponseDueDate;
                else
                    return null;
            }

            // The regex turns each line feed that has no carriage return before it into CRLF, so
            // "a\nb\r\nc" becomes "a\r\nb\r\nc", and existing CRLF pairs are not doubled. An
            // unknown response type id falls back to the id's string form as the display name, and
            // SequenceNumber is not set on this path.
            PWDocResponse parsedResponse = new PWDocResponse()
            {
                Comment = response.Comment == null ? null : Regex.Replace(response.Comment, @"(?<!\r)\n", "\r\n") /* Add Missing carriage returns */,
                PersonEmail = userEmail,
                DueDate = dueDate,
                PackageItemId = packageItem.Id,
                ResponseId = response.Id,
                RecipientId = recipient.Id,
                ProjectName = recipient.ProjectName,
                Response = response.ResponseType == null ? null : new TransmittalResponse()
                {
                    Id = response.ResponseType.Id,
                    Name = possibleResponses.ContainsKey(response.ResponseType.Id) ? possibleResponses[response.ResponseType.Id] : response.ResponseType.Id.ToString(),
                    Type = response.ResponseType.Type.ToPWResponseType()
                },
                ResponseDate = response.CommitedDate,
                
                AdditionalReviews = PWDocResponseAdditionalReview.CreateAdditionalReviewInstances(response.AdditionalReviews, additionalReviews, recipients, possibleResponses, userEmail, response.CommitedDate.HasValue),
                Attachments = response.Files == null
                        ? null
                        : response.Files.Select(f => new PWResponseAttachment()
                        {
                            PWAttachmentGuid = f.File.Bindings.GetPWDocId(),
                            PwSequenceNo = f.File.Bindings.GetPWDocSequence(),
                            FileId = f.Id,
                            FileInstanceId = f.File.Id,
                            FileName = f.File.Name,
                            TransmittalDocUri = new Uri(f.File.Url),
                            FileType = f.File.GetFileType(),
                            Size = f.File.Size
                        }).ToArray()
            };
            // The committed flag passed to CreateAdditionalReviewInstances is true exactly when
            // CommitedDate has a value.
            return parsedResponse;
        }

        /// <summary>
        /// A recipient with no project link is shown under the Pending_User_Project resource text
        /// instead of a project name. This path calls the string overload directly, so no element
        /// is ever null.
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertOutgoingResponses(BTSTypes.OutgoingPackageRecipient recipient)
        {
            return recipient.Responses.Select(resp => ConvertOutgoingResponse(recipient.UserInfo.Email, recipient.ProjectLink == null ? Properties.Resources.Pending_User_Project : recipient.ProjectLink.LinkedProjectInfo.Name, recipient.Id, resp));
        }

        /// <summary>
        /// Returns null for recipients whose link invite was removed or declined, hiding their
        /// responses; callers must filter nulls, as ConvertItemResponses does.
        /// </summary>
        internal static PWDocResponse ConvertOutgoingResponse(BTSTypes.Operation.GetOutgoingPackage.OutgoingRecipientInfo recipient, BTSTypes.OutgoingPackageItemResponse responses)
        {
            if (recipient.LinkInviteStatus == BRIRIBEX.Model.Enum.ProjectLinkStatus.Removed ||
                recipient.LinkInviteStatus == BRIRIBEX.Model.Enum.ProjectLinkStatus.Declined)
                return null;

            return ConvertOutgoingResponse(recipient.PersonEmail, recipient.ProjectName, recipient.Id, responses);
        }

        /// <summary>
        /// Shared by both outgoing paths; it is the only converter that fills BindingId on
        /// attachments.
        /// </summary>
        internal static PWDocResponse ConvertOutgoingResponse(string userEmail, string projectName, Guid recipientId, BTSTypes.OutgoingPackageItemResponse resp)
        {
            return new PWDocResponse()
            {
                Comment = resp.Comment,
                ProjectName = projectName,
                PersonEmail = userEmail,
                DueDate = null, // Outgoing responses have no Dates
                PackageItemId = resp.PackageItem.Id,
                ResponseId = resp.Id,
                RecipientId = recipientId,
                Response = new TransmittalResponse()
                {
                    Id = resp.ResponseType.Id,
                    Name = resp.ResponseType.Name,
                    Type = resp.ResponseType.Type.ToPWResponseType(),
                    SequenceNumber = resp.ResponseType.SequenceNumber
                },
                ResponseDate = resp.CommitedDate,
                Attachments = resp.Files == null
                        ? null
                        : resp.Files.Select(f => new PWResponseAttachment()
                        {
                            PWAttachmentGuid = f.File.Bindings.GetPWDocId(),
                            PwSequenceNo = f.File.Bindings.GetPWDocSequence(),
                            BindingId = f.File.Bindings.GetPWBindingId(),
                            FileId = f.Id,
                            FileInstanceId = f.File.Id,
                            FileName = f.File.Name,
                            TransmittalDocUri = new Uri(f.File.Url),
                            FileType = f.File.GetFileType(),
                            Size = f.File.Size
                        }).ToArray()
            };
        }

        /// <summary>
        /// Returns the due date of the first review in the item's collection that belongs to the
        /// recipient, or null when the item has no entry or no review matches.
        /// </summary>
        private static DateTime? GetAdvisoryResponseDueDate(BTSTypes.IncomingPackageItemResponse response, IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc, Guid recipientId)
        {
            if (!additionalReviewsByDoc.TryGetValue(response.PackageItem.Id, out ICollection<PWDocResponseAdditionalReview> col))
                return null;
            var additionalReview = col.FirstOrDefault(r => r.RecipientId == recipientId);
            if (additionalReview == null)
                return null;
            return additionalReview.DueDate;
        }

        internal static Dictionary<string, IEnumerable<PWDocResponse>> ConvertIncomingResponses(PWIncomingTransmittal transmittal, IEnumerable<string> usersEmails)
        {
            Dictionary<string, IEnumerable<PWDocResponse>> responsesByUser = new Dictionary<string, IEnumerable<PWDocResponse>>();

            foreach (string userEmail in usersEmails)
            {
                // ToList fixes each user's list at call time, so later changes to
                // transmittal.Responses do not show up in the result.
                var responses = transmittal.Responses.Where(r => string.Equals(r.PersonEmail, userEmail, StringComparison.InvariantCultureIgnoreCase)).ToList();

                if (responses.Any())
                    responsesByUser.Add(userEmail, responses);
            }

            return responsesByUser;
        }

        /// <summary>
        /// Rebuilds each ItemInfo response as an OutgoingPackageItemResponse so the shared outgoing
        /// converter can handle both source shapes. Unlike the incoming path, an unknown response
        /// type gets an empty name rather than its id.
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertItemResponses(IDictionary<Guid, BTSTypes.Operation.GetOutgoingPackage.OutgoingRecipientInfo> recipientMap, Dictionary<Guid, string> possibleResponseNames, BTSTypes.Operation.GetOutgoingPackage.ItemInfo item)
        {

            // Responses from recipients missing from the map are skipped; the result is deferred
            // and is re-evaluated on each enumeration.
            return item.Responses
                .Where(resp => recipientMap.ContainsKey(resp.RecipientId))
                .Select(resp => {
                    // Safe to index because the Where above already checked the key.
                    var recipient = recipientMap[resp.RecipientId];
                    // Returns null for removed or declined recipients, and the trailing Where
                    // drops those entries.
                    return ConvertOutgoingResponse(
                        recipient,
                        new BTSTypes.OutgoingPackageItemResponse()
                        {
                            Comment = resp.Comment,
                            PackageItem = new BTSTypes.OutgoingPackageItem()
                            {
                                Id = item.Id,
                            },
                            Id = resp.Id,
                            ResponseType = new BTSTypes.OutgoingPackagePossibleItemResponse()
                            {
                                Id = resp.ResponseType.Id,
                                Name = possibleResponseNames.ContainsKey(resp.ResponseType.Id) ? possibleResponseNames[resp.ResponseType.Id] : "",
                                Type = resp.ResponseType.Type,
                            },
                            CommitedDate = resp.CommitedDate,
                            Files = resp.Files == null ? null : resp.Files.Select(f => new BTSTypes.OutgoingPackageItemResponseFile()
                            {
                                Id = f.Id,
                                File = new BTSTypes.File()
                                {
                                    Id = f.File.Id,
                                    Name = f.File.Name,
                                    Url = f.File.Url,
                                    Type = f.File.Type,
                                    Size = f.File.Size,
                                    Bindings = f.File.Bindings.Select(b => new BTSTypes.FileBinding()
                                    {
                                        BindingType = b.BindingType,
                                        BindingUrl = b.BindingUrl,
                                        Id = b.Id,
                                        Revision = b.Revision,
                                    }).ToArray()
                                }
                            }).ToArray()
                        }
                    );
                })
                .Where(x => null != x);

        }
    }
}
