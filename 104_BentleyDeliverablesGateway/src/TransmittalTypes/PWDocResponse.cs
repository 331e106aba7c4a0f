/*
 * Converts transmittal package item responses from the BTSTypes service models into flat
 * PWDocResponse records. Each record holds the responder's email, project name, response type,
 * dates, optionality, additional reviews and file attachments. The incoming overloads narrow
 * advisory recipients to the items where they take part in an additional review, and take their
 * due date from that review. The outgoing conversions always leave DueDate null. Draft item
 * responses are first rebuilt as OutgoingPackageItemResponse entities and then passed to the
 * outgoing converter, which drops recipients whose project link is pending or rejected. A separate
 * overload groups an incoming transmittal's converted responses by user email.
 */
using OutgoingRecipientInfo = BTSTypes.Operation.GetDraft.OutgoingRecipientInfo;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using BRIRIBEX.Model.Enum;
using global::BTSTypes;
using global::BTSTypes.Operation.GetIncomingPackage;
using global::BTSTypes.Operation.GetOutgoingPackage;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ItemInfo = global::BTSTypes.Operation.GetIncomingPackage.ItemInfo;
using ResponseInfo = global::BTSTypes.Operation.GetIncomingPackage.ResponseInfo;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// One recipient's response to one package item; its public fields are filled only by the
    /// static factory methods below.
    /// </summary>
    public class PWDocResponse
    {
        public string EbPersonUri;
        public Guid EbTransmittalId;
        public string ProjectName;
        public string PersonEmail;
        /// <summary>
        /// Null in the ItemInfo-based incoming path when the service response carries no
        /// ResponseType.
        /// </summary>
        public TransmittalResponse Response;
        public DateTime? ResponseDate;
        /// <summary>
        /// Set only for advisory recipients on incoming responses; every outgoing conversion leaves
        /// it null.
        /// </summary>
        public DateTime? DueDate;
        public string Comment;
        /// <summary>
        /// Null when the source response has no Files collection, otherwise one attachment per file
        /// in the same order.
        /// </summary>
        public PWResponseAttachment[] Attachments;
        public Guid PackageItemId;
        public Guid ResponseId;
        public Guid RecipientId;
        public IEnumerable<PWDocResponseAdditionalReview> AdditionalReviews;
        /// <summary>
        /// True when the recipient is not required to respond; in the outgoing path a response with
        /// no Recipient counts as not optional.
        /// </summary>
        public bool Optional;

        /// <summary>
        /// Builds one PWDocResponse per response of an IncomingPackageRecipient, with
        /// additionalReviewsByDoc keyed by package item id; the Select is not materialized, so the
        /// conversion reruns on each enumeration.
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertIncomingResponses(IncomingPackageRecipient recipient, IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc)
        {
            // Read once and reused as PersonEmail on every response and as the email passed to
            // each additional review instance.
            string userEmail = recipient.ProjectParticipant.UserInfo.Email;

            IEnumerable<IncomingPackageItemResponse> itemResponses = recipient.Responses;
            
            // For Advisory recipients, filter out all package items that do not contain an Additional Review entry for the Advisor Recipient
            if(recipient.IsAdvisoryRecipient && !recipient.IsDelegate)
            {
                // Example: an advisor that is not a delegate has responses for items A and B, and
                // only A's review list holds an entry with its RecipientId, so only A's response
                // is kept; a delegate keeps every response.
                itemResponses = itemResponses.Where(r =>
                {
                    ICollection<PWDocResponseAdditionalReview> docReviews;
                    return additionalReviewsByDoc.TryGetValue(r.PackageItem.Id, out docReviews)
                    && docReviews.Any(rev => rev.RecipientId == recipient.Id);
                });
            }

            // Advisory recipients get their due date from the matching additional review; other
            // recipients get null. Optional comes from the response's own Recipient, not from the
            // outer recipient.
            return itemResponses.Select(resp => new PWDocResponse
                {
                    Comment = resp.Comment,
                    PersonEmail = userEmail,
                    DueDate = recipient.IsAdvisoryRecipient ? GetAdvisoryResponseDueDate(resp, additionalReviewsByDoc, recipient.Id) : (DateTime?)null,
                    PackageItemId = resp.PackageItem.Id,
                    ResponseId = resp.Id,
                    RecipientId = recipient.Id,
                    ProjectName = (recipient.ProjectParticipant.Project == null ? null : recipient.ProjectParticipant.Project.Name),
                    Response = new TransmittalResponse
                    {
                        Id = resp.ResponseType.Id,
                        Name = resp.ResponseType.Name,
                        Type = resp.ResponseType.Type.ToPWResponseType(),
                        SequenceNumber = resp.ResponseType.SequenceNumber
                    },
                    ResponseDate = resp.CommitedDate,
                    AdditionalReviews = PWDocResponseAdditionalReview.CreateAdditionalReviewInstances(resp, additionalReviewsByDoc, userEmail),
                    Optional = !resp.Recipient.IsResponseRequired,
                    Attachments = resp.Files == null ? null : resp.Files.Select(f => new PWResponseAttachment
                    {
                        PWAttachmentGuid = PWHelper.GetPWDocId(f.ExternalId),
                        PwSequenceNo = PWHelper.GetPWDocSequence(f.File.Revision),
                        FileId = f.Id,
                        FileInstanceId = f.File.Id,
                        FileName = f.File.Name,
                        TransmittalDocUri = new Uri(f.File.Url),
                        FileType = PWHelper.GetFileType(f.File),
                        Size = f.File.Size
                    }).ToArray()
                });
        }
    
        /// <summary>
        /// Converts the responses on one ItemInfo, skipping those whose RecipientId is not in
        /// recipients and dropping the null results of ConvertIncomingResponse, then materializes
        /// the list.
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertIncomingResponses(ItemInfo packageItem, IDictionary<Guid, IncomingRecipientInfo> recipients, IDictionary<Guid, string> possibleResponses)
        {
            // Additional reviews are collected once per item and shared by every response's
            // conversion, rather than being rebuilt per response.
            IEnumerable<PWDocResponseAdditionalReview> additionalReviewers = PWDocResponseAdditionalReview.CollectAdditionalReviews(packageItem, recipients, possibleResponses);
            return packageItem.Responses
                .Where(r => recipients.ContainsKey(r.RecipientId))
                .Select(r => ConvertIncomingResponse(packageItem, r, recipients, additionalReviewers, possibleResponses))
                .Where(s => s != null)
                .ToList();
        }

        /// <summary>
        /// Throws InvalidOperationException when the response's recipient is not in the map, and
        /// returns null for an advisory recipient with no live additional review on this item.
        /// </summary>
        internal static PWDocResponse ConvertIncomingResponse(ItemInfo packageItem, ResponseInfo response, IDictionary<Guid, IncomingRecipientInfo> recipients, IEnumerable<PWDocResponseAdditionalReview> additionalReviews, IDictionary<Guid, string> possibleResponses)
        {

            if (!recipients.ContainsKey(response.RecipientId))
            {
                throw new InvalidOperationException("No recipient associated with response");
            }

            IncomingRecipientInfo recipient = recipients[response.RecipientId];

            string userEmail = recipient.PersonEmail;

            DateTime? responseDueDate = null;
            // Searches the additional reviews of all responses on the item, not just this
            // response, and takes the earliest-due review that is not deleted and belongs to this
            // recipient; for reviews due on the 5th and the 3rd, the 3rd wins.
            if (recipient.IsAdvisoryRecipient)
            {
                // Advisor recipients: get the response date for the additional review instance
                AdditionalReviewsInfo additionalReview = packageItem.Responses.SelectMany(r => r.AdditionalReviews)
                    .OrderBy(r => r.ResponseDueDate)
                    .FirstOrDefault(r => !r.IsDeleted && r.RecipientId == recipient.Id);
                
                if(additionalReview != null)
                {
                    responseDueDate = additionalReview.ResponseDueDate;
                }
                else
                {
                    // The Advisor recipient has not yet been assigned to this item (i.e. not a participant in the additional review)
                    // - this can occur if the response is supposed to start at a future date so it does not appear in this request
                    // - However, logically, we should not get here because it should not exist in the affected Response list and should have been filtered out of the "recipients" mapping passed in
                    //    * and the PackageItem, provided by the client, is also supposed to filter the set of Responses to those that are applicable for the recipient
                    // - Return null - this response should be filtered out by the caller
                    return null;
                }
            }

            // The comment regex turns each newline that has no preceding carriage return into
            // CRLF, so "a\nb\r\nc" becomes "a\r\nb\r\nc". Response names fall back to the type
            // id's string when the id is missing from possibleResponses, and SequenceNumber is not
            // set here. Attachment ids come from the file bindings, and additional reviews are
            // told whether this response has been committed.
            return new PWDocResponse
            {
                Comment = response.Comment == null ? null : Regex.Replace(response.Comment, "(?<!\r)\n", "\r\n"), // PW Desktop expects carriage returns, not plain newlines
                PersonEmail = userEmail,
                DueDate = responseDueDate,
                PackageItemId = packageItem.Id,
                ResponseId = response.Id,
                RecipientId = recipient.Id,
                ProjectName = recipient.ProjectName,
                Response = response.ResponseType == null ? null : new TransmittalResponse
                {
                    Id = response.ResponseType.Id,
                    Name = possibleResponses.ContainsKey(response.ResponseType.Id) ? possibleResponses[response.ResponseType.Id] : response.ResponseType.Id.ToString(),
                    Type = response.ResponseType.Type.ToPWResponseType()
                },
                ResponseDate = response.CommitedDate,
                AdditionalReviews = PWDocResponseAdditionalReview.CreateAdditionalReviewInstances(response.AdditionalReviews, additionalReviews, recipients, possibleResponses, userEmail, response.CommitedDate.HasValue),
                Optional = !recipient.IsResponseRequired,
                Attachments = response.Files == null ? null : response.Files.Select(f => new PWResponseAttachment
                {
                    PWAttachmentGuid = PWHelper.GetPWDocId( f.File.Bindings ),
                    PwSequenceNo = PWHelper.GetPWDocSequence( f.File.Bindings ),
                    FileId = f.Id,
                    FileInstanceId = f.File.Id,
                    FileName = f.File.Name,
                    TransmittalDocUri = new Uri(f.File.Url),
                    FileType = PWHelper.GetFileType(f.File),
                    Size = f.File.Size
                }).ToArray()
            };
        }

        /// <summary>
        /// Uses the recipient's email and, when it has no ProjectLink, the Pending_User_Project
        /// resource string as project name; unlike the OutgoingRecipientInfo overload it applies no
        /// link-status filter.
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertOutgoingResponses(OutgoingPackageRecipient recipient)
        {
            return recipient.Responses.Select(resp => ConvertOutgoingResponse(recipient.UserInfo.Email, recipient.ProjectLink == null ? Resources.Pending_User_Project : recipient.ProjectLink.LinkedProjectInfo.Name , recipient.Id, resp));
        }

        /// <summary>
        /// Returns null for a Pending or Rejected link invite status, so every caller must filter
        /// out nulls.
        /// </summary>
        internal static PWDocResponse ConvertOutgoingResponse(OutgoingRecipientInfo recipient, OutgoingPackageItemResponse responses)
        {
            if (recipient.LinkInviteStatus == BRIRIBEX.Model.Enum.ProjectLinkStatus.Pending || recipient.LinkInviteStatus == BRIRIBEX.Model.Enum.ProjectLinkStatus.Rejected)
            {
                return null;
            }
            else
            {
                return ConvertOutgoingResponse(recipient.PersonEmail, recipient.ProjectName, recipient.Id, responses);
            }
        }

        /// <summary>
        /// Outgoing records always have a null DueDate and leave AdditionalReviews unset. BindingId
        /// on attachments is filled only in this conversion.
        /// </summary>
        internal static PWDocResponse ConvertOutgoingResponse(string userEmail, string projectName, Guid recipientId, OutgoingPackageItemResponse resp)
        {
            return new PWDocResponse
            {
                Comment = resp.Comment,
                ProjectName = projectName,
                PersonEmail = userEmail,
                DueDate = null,
                PackageItemId = resp.PackageItem.Id,
                ResponseId = resp.Id,
                RecipientId = recipientId,
                Response = new TransmittalResponse
                {
                    Id = resp.ResponseType.Id,
                    Name = resp.ResponseType.Name,
                    SequenceNumber = resp.ResponseType.SequenceNumber,
                    Type = resp.ResponseType.Type.ToPWResponseType()
                },
                ResponseDate = resp.CommitedDate,
                Optional = resp.Recipient != null && !resp.Recipient.IsResponseRequired,
                Attachments = resp.Files == null ? null : resp.Files.Select(f => new PWResponseAttachment
                {
                    PWAttachmentGuid = PWHelper.GetPWDocId( f.File.Bindings ),
                    PwSequenceNo = PWHelper.GetPWDocSequence( f.File.Bindings ),
                    BindingId = PWHelper.GetPWBindingId( f.File.Bindings ),
                    FileId = f.Id,
                    FileInstanceId = f.File.Id,
                    FileName = f.File.Name,
                    TransmittalDocUri = new Uri(f.File.Url),
                    FileType = PWHelper.GetFileType(f.File),
                    Size = f.File.Size
                }).ToArray()
            };
        }

        /// <summary>
        /// Returns null when the item has no additional reviews or none for this recipient;
        /// otherwise returns the DueDate of the first review for that recipient in collection
        /// order.
        /// </summary>
        private static DateTime? GetAdvisoryResponseDueDate(IncomingPackageItemResponse response, IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc,  Guid recipientId)
        {
            ICollection<PWDocResponseAdditionalReview> docAdditionalReview;
            if (!additionalReviewsByDoc.TryGetValue(response.PackageItem.Id, out docAdditionalReview))
            {
                return null;
            }

            PWDocResponseAdditionalReview advisorReview = docAdditionalReview.FirstOrDefault(r => r.RecipientId == recipientId);
            
            if (advisorReview == null)
            {
                return null;
            }
            else
            {
                return advisorReview.DueDate;
            }
        }

        /// <summary>
        /// Group the Incoming Package review responses by internal user (groupping multiple responses for the same user together).
        /// </summary>
        /// <param name="transmittal"></param>
        /// <param name="usersEmails"></param>
        internal static Dictionary<string, IEnumerable<PWDocResponse>> ConvertIncomingResponses(PWIncomingTransmittal transmittal, IEnumerable<string> usersEmails)
        {
            // Keys are the emails exactly as given in usersEmails, while matching against
            // PersonEmail ignores case.
            var responses = new Dictionary<string, IEnumerable<PWDocResponse>>();

            foreach (string userEmail in usersEmails)
            {
                var userResponses = transmittal.Responses.Where(r => string.Equals(r.PersonEmail, userEmail, StringComparison.InvariantCultureIgnoreCase)).ToList();
                // Users with no matching responses get no key at all, rather than an empty list.
                if(userResponses.Any())
                {
                    // A repeated email in usersEmails makes Add throw ArgumentException; two
                    // emails that differ only in case become separate keys that hold the same
                    // responses.
                    responses.Add( userEmail, userResponses );
                }
            }

            return responses;
        }


        /// <summary>
        /// Create a PWDocResponse for each Outgoing Package Item Response associated with a Recipient on the Outgoing Package Item
        /// </summary>
        internal static IEnumerable<PWDocResponse> ConvertItemResponses(IDictionary<Guid, OutgoingRecipientInfo> recipientMap, Dictionary<Guid, string> possibleResponseNames, BTSTypes.Operation.GetDraft.ItemInfo item)
        {
           // Lazily yields results with no ToList, so each enumeration rebuilds the entities;
           // responses whose recipient is not in recipientMap are skipped.
           return item.Responses
                .Where(resp => recipientMap.ContainsKey(resp.RecipientId))
                .Select(resp => 
                {
                    OutgoingRecipientInfo recipient = recipientMap[resp.RecipientId];

                    // Rebuilds only the fields ConvertOutgoingResponse reads. Recipient is left
                    // unset, so these records always come out with Optional false. A response type
                    // id missing from possibleResponseNames gets an empty name, not the id string
                    // used in the incoming path.
                    var responseEntity = new OutgoingPackageItemResponse
                    {
                        Comment = resp.Comment,
                        PackageItem = new OutgoingPackageItem{ Id = item.Id },
                        Id = resp.Id,
                        ResponseType = new OutgoingPackagePossibleItemResponse{ Id = resp.ResponseType.Id, Name = possibleResponseNames.ContainsKey(resp.ResponseType.Id) ? possibleResponseNames[resp.ResponseType.Id] : "", Type = resp.ResponseType.Type },
                        CommitedDate = resp.CommitedDate,
                        Files = resp.Files == null ? null : resp.Files.Select(f => new OutgoingPackageItemResponseFile 
                        {
                            Id = f.Id,
                            File = new File 
                            {
                                Id = f.File.Id,
                                Name = f.File.Name,
                                Url = f.File.Url,
                                Type = f.File.Type,
                                Size = f.File.Size,
                                Bindings = f.File.Bindings.Select( b => new FileBinding{ Id = b.Id, BindingType = b.BindingType, BindingUrl =  b.BindingUrl, Revision = b.Revision} ).ToArray()
                            }
                        }).ToArray()
                    };

                    // Yields null for pending or rejected project links, which the following Where
                    // removes.
                    return ConvertOutgoingResponse( recipient, responseEntity );
                })
               .Where(x => x != null);
        }
    }
}
