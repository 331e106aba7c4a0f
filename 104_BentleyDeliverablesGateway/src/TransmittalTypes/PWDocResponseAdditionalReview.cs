/*
 * Turns additional-review records from two service shapes, incoming package responses and item
 * info, into one flat review type with a normalized response. The static builders put the current
 * user's reviews first and then merge in reviews gathered from other recipients, skipping
 * duplicates. CollectAdditionalReviewsByDoc builds the per-item map that the first builder reads.
 * CollectAdditionalReviews uses CollectPendingResponders to decide whether the recipient who added
 * a review has already responded, which turns open reviews into not-required ones.
 */
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Gateway.Helpers;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// Document Service type that contains information about related Response by a related Recipient
    /// </summary>
    public class PWDocResponseAdditionalReview {
        /// <summary>
        /// Review Id
        /// </summary>
        public Guid Id;
        /// <summary>
        /// Guid of reviewer participant
        /// </summary>
        public Guid RecipientId;
        /// <summary>
        /// E-mail of reviewer participant
        /// </summary>
        public string PersonEmail;
        /// <summary>
        /// Response to a document
        /// </summary>
        public TransmittalResponse Response;
        /// <summary>
        /// Public comment of reviewer participant
        /// </summary>
        public string Comment;
        /// <summary>
        /// Date the reviewer participant committed the review
        /// </summary>
        public DateTime? CommittedDate;
        /// <summary>
        /// Individual due date
        /// </summary>
        public DateTime DueDate;
        /// <summary>
        /// Public attached file for reviewer participant
        /// </summary>
        public PWResponseAttachment[] Attachments;
        /// <summary>
        /// Check flag for changed after assigned participant for review.
        /// </summary>
        public bool? IsChangedAfterIncludeInResponse;
        /// <summary>
        /// User added this reviewer
        /// </summary>
        public string AddedBy;
        /// <summary>
        /// True if current user is adding reviewer
        /// </summary>
        public bool? IsAddedByMe;

        /// <summary>
        /// Takes the non-deleted reviews of resp first, marked as added by currentUser. It then
        /// appends the reviews stored in additionalReviewsByDoc for the same package item whose
        /// recipient is not already listed, so the current user's entry wins for a shared
        /// recipient. A missing key adds nothing.
        /// </summary>
        internal static IEnumerable<PWDocResponseAdditionalReview> CreateAdditionalReviewInstances(
            IncomingPackageItemResponse resp,
            IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc, string currentUser) {
            List<PWDocResponseAdditionalReview> allReviewers = new List<PWDocResponseAdditionalReview>(
                from a in resp.AdditionalReviews.Where(a => !a.IsDeleted)
                select new PWDocResponseAdditionalReview(a, currentUser, true)
            );
            ICollection<PWDocResponseAdditionalReview> reviews;
            if (additionalReviewsByDoc.TryGetValue(resp.PackageItem.Id, out reviews)) {
                allReviewers.AddRange(from r in reviews where allReviewers.All(rev => rev.RecipientId != r.RecipientId) select r);
            }

            return allReviewers;
        }
        /// <summary>
        /// Builds the current user's non-deleted reviews first, then appends entries from
        /// additionalReviews whose recipient is in recipients. An entry is skipped only if one
        /// already present has both the same recipient and the same AddedBy, so one recipient may
        /// appear twice when added by different users. Every non-deleted entry of reviews must have
        /// its RecipientId in recipients, since the indexer throws otherwise.
        /// </summary>
        internal static IEnumerable<PWDocResponseAdditionalReview> CreateAdditionalReviewInstances(IEnumerable<AdditionalReviewsInfo> reviews,
            IEnumerable<PWDocResponseAdditionalReview> additionalReviews, IDictionary<Guid, IncomingRecipientInfo> recipients,
            IDictionary<Guid, string> possibleResponses, string currentUser, bool currentUserResponded) {


            IEnumerable<PWDocResponseAdditionalReview> parentTrRevs = from a in reviews where !a.IsDeleted
                select new PWDocResponseAdditionalReview(a, currentUser, true, recipients[a.RecipientId], possibleResponses, currentUserResponded);

            List<PWDocResponseAdditionalReview> allReviewers = new List<PWDocResponseAdditionalReview>(parentTrRevs);
	        if (additionalReviews == null) {
                return allReviewers;
            }
            allReviewers.AddRange(from r in additionalReviews.Where(r => recipients.ContainsKey(r.RecipientId))
				where !allReviewers.Any(rev => rev.RecipientId == r.RecipientId && rev.AddedBy == r.AddedBy) select r);
            return allReviewers;
        }

        /// <summary>
        /// The email is read through Recipient.ProjectParticipant.UserInfo, so that whole chain
        /// must be present. Each file's URL must parse as an absolute Uri, or new Uri throws.
        /// </summary>
        internal PWDocResponseAdditionalReview(IncomingPackageItemResponseAdditionalReview a, string addedBy, bool isAddedByMe) {
            Id = a.Id;
            RecipientId = a.Recipient.Id;
            Comment = a.Comment;
            PersonEmail = a.Recipient.ProjectParticipant.UserInfo.Email;
            IsChangedAfterIncludeInResponse = a.IsChangedAfterIncludeInResponse;
            this.AddedBy = addedBy;
            IsAddedByMe = isAddedByMe;
            CommittedDate = a.CommitedDate;
            DueDate = a.ResponseDueDate;
            Attachments = (from f in a.Files select new PWResponseAttachment {
                FileId = f.Id,
                FileInstanceId = f.File.Id,
                FileName = f.File.Name,
                TransmittalDocUri = new Uri(f.File.Url),
                FileType = PWHelper.GetFileType(f.File),
                Size = f.File.Size
            }).ToArray();
            // Without a response type the review gets an empty response: Guid.Empty, an empty
            // name, PWResponseType.None and sequence number -1.
            Response = new TransmittalResponse{Id = a.ResponseType == null ? Guid.Empty : a.ResponseType.Id,
                Name = a.ResponseType == null ? "" : a.ResponseType.Name,
                Type = a.ResponseType == null ? PWResponseType.None : a.ResponseType.Type.ToPWResponseType(),
                SequenceNumber = a.ResponseType == null? -1:a.ResponseType.SequenceNumber
            };
        }

        /// <summary>
        /// Takes the email from the supplied recipient and the response name from possibleResponses
        /// rather than from the review itself. SequenceNumber is left at its default here.
        /// </summary>
        internal PWDocResponseAdditionalReview(AdditionalReviewsInfo a, string addedBy, bool isAddedByMe, IncomingRecipientInfo recipient,
            IDictionary<Guid, string> possibleResponses, bool parentAlreadyResponded) {
            Id = a.Id;
            RecipientId = a.RecipientId;
            Comment = a.Comment;
            PersonEmail = recipient.PersonEmail;
            IsChangedAfterIncludeInResponse = a.IsChangedAfterIncludeInResponse;
            this.AddedBy = addedBy;
            IsAddedByMe = isAddedByMe;
            CommittedDate = a.CommitedDate;
            DueDate = a.ResponseDueDate;
            Attachments = (from f in a.Files select new PWResponseAttachment {
                FileId = f.Id,
                FileInstanceId = f.File.Id,
                FileName = f.File.Name,
                TransmittalDocUri = new Uri(f.File.Url),
                FileType = PWHelper.GetFileType(f.File),
                Size = f.File.Size
            }).ToArray();
            var hasResponse = CommittedDate.HasValue;
            // For example, parentAlreadyResponded true with CommittedDate null yields Guid.Empty,
            // an empty name and NotRequired even when a response type was chosen. A response type
            // id missing from possibleResponses keeps its id and type but gets an empty name.
            var notApplicable = a.ResponseType == null || (parentAlreadyResponded && !hasResponse);
            Response = new TransmittalResponse{
                Id = notApplicable ? Guid.Empty : a.ResponseType.Id,
                Name = notApplicable || !possibleResponses.ContainsKey(a.ResponseType.Id) ? "" : possibleResponses[a.ResponseType.Id],
                Type = notApplicable ? PWResponseType.NotRequired : a.ResponseType.Type.ToPWResponseType()
            };
        }

        /// <summary>
        /// Pairs each recipient's responses with that recipient's email and groups them by package
        /// item id. For each item it builds reviews from the non-deleted additional reviews whose
        /// reviewer is among recipients, with AddedBy set to the email of the response's owner and
        /// IsAddedByMe false. When several reviews target one reviewer on one item, only the
        /// earliest DueDate is kept. For example, reviews due on day 3 and day 5 leave only the day
        /// 3 entry.
        /// </summary>
        internal static IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> CollectAdditionalReviewsByDoc(ICollection<IncomingPackageRecipient> recipients) {

            return recipients.SelectMany(rec => rec.Responses.Select(resp => Tuple.Create(resp, rec.ProjectParticipant.UserInfo.Email))).GroupBy(r => r.Item1.PackageItem.Id).ToDictionary(r => r.Key,
                r => (ICollection<PWDocResponseAdditionalReview>) r.SelectMany(res => res.Item1.AdditionalReviews.Where(rew => !rew.IsDeleted && recipients.Any(rec => rec.Id == rew.Recipient.Id)).Select(rew => new PWDocResponseAdditionalReview(rew, res.Item2, false))).GroupBy(rew => rew.RecipientId).Select(group => group.OrderBy(rew => rew.DueDate).First()).ToList());
        }
        /// <summary>
        /// The pending set is computed once, but the returned query is deferred and runs again on
        /// each enumeration. AddedBy is the email of the response's recipient, or null when that
        /// recipient is unknown or mapped to null. A review counts as having a responded parent
        /// when the recipient who added it is not pending.
        /// </summary>
        internal static IEnumerable<PWDocResponseAdditionalReview> CollectAdditionalReviews(ItemInfo packageItem,
        IDictionary<Guid, IncomingRecipientInfo> recipients, IDictionary<Guid, string> possibleResponses) {
            var pendingResponders = CollectPendingResponders(packageItem, recipients);

            return packageItem.Responses.SelectMany(r => r.AdditionalReviews.Where(a => !a.IsDeleted && recipients.ContainsKey(a.RecipientId))
                .Select(a => new PWDocResponseAdditionalReview(a, recipients.ContainsKey(r.RecipientId) ? recipients[r.RecipientId]?.PersonEmail : null, false,
                    recipients[a.RecipientId], possibleResponses, !pendingResponders.Contains(r.RecipientId))));
        }

        /// <summary>
        /// Starts with known, non-advisory recipients whose own response is uncommitted, then walks
        /// breadth-first through each pending recipient's uncommitted additional reviews, adding
        /// their reviewers. For example, if A has not committed, A's response has an uncommitted
        /// review for B, and B's response has one for C, the result is A, B and C.
        /// </summary>
        private static HashSet<Guid> CollectPendingResponders(ItemInfo packageItem, IDictionary<Guid, IncomingRecipientInfo> recipients) {
            HashSet<Guid> allReviewers = new HashSet<Guid>(packageItem.Responses.Where(r => !r.CommitedDate.HasValue && recipients.ContainsKey(r.RecipientId) 
                && !recipients[r.RecipientId].IsAdvisoryRecipient).Select(r => r.RecipientId));
            Queue<Guid> pendingReviewers = new Queue<Guid>(allReviewers);
            while (pendingReviewers.Any()) {
                var reviewerId = pendingReviewers.Dequeue();
                // Only the first response of a recipient is followed; a recipient with no response
                // adds nothing further.
                var reviewer = packageItem.Responses.FirstOrDefault(r => r.RecipientId == reviewerId);
                if (reviewer?.AdditionalReviews != null) {
                    var nextReviewers = reviewer.AdditionalReviews.Where(a=>!a.CommitedDate.HasValue).Select(a => a.RecipientId).ToList();
                    if (nextReviewers.Any()) {
                        foreach (var nextReviewer in nextReviewers) {
                            // Only newly seen reviewers are queued, so each is visited once and
                            // chains that loop back still end.
                            if (!allReviewers.Contains(nextReviewer)) {
                                allReviewers.Add(nextReviewer);
                                pendingReviewers.Enqueue(nextReviewer);
                            }
                        }
                    }
                }
            }
            return allReviewers;
        }
    }
}
