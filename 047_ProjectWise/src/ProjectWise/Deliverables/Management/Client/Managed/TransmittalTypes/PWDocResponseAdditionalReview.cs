/*
 * Builds the additional-review entries (reviews a package recipient forwards to another recipient)
 * that are attached to a document response. Each entry is built from either of two source shapes,
 * nested incoming-package data or flat item info. Collector methods first gather reviews added by
 * other recipients per document, and the CreateAdditionalReviewInstances overloads then merge
 * those with the current user's own reviews. In the flat-info path, CollectPendingResponders
 * decides whether a review's owner has already responded, and so whether the review's response is
 * marked not required.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BTSTypes;
using BTSTypes.Constants;
using BTSTypes.Enums;
using BTSTypes.Operation.GetIncomingPackage;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    #pragma warning disable 1591 // disables warning comments not documented
    public class PWDocResponseAdditionalReview
    {
        public Guid Id;
        public Guid RecipientId;
        public string PersonEmail;
        public TransmittalResponse Response;
        public string Comment;
        /// <summary>
        /// Null means the reviewer has not committed a response; the flat-info constructor relies
        /// on this to decide whether an earlier response still counts.
        /// </summary>
        public DateTime? CommittedDate;
        public DateTime DueDate;
        public PWResponseAttachment[] Attachments;
        public bool? IsChangedAfterIncludeInResponse;
        /// <summary>
        /// Email of the recipient whose response owns this review; IsAddedByMe is true only for
        /// entries built for the current user's own response.
        /// </summary>
        public string AddedBy;
        public bool? IsAddedByMe;
        internal static IEnumerable<PWDocResponseAdditionalReview> CreateAdditionalReviewInstances(IncomingPackageItemResponse resp, IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> additionalReviewsByDoc, string currentUser)
        {
            // The current user's own non-deleted reviews come first, so they win over entries for
            // the same reviewer added by others.
            var allReviewers = new List<PWDocResponseAdditionalReview>(resp.AdditionalReviews.Where(a => !a.IsDeleted).Select(a => new PWDocResponseAdditionalReview(a, currentUser, true)));

            ICollection<PWDocResponseAdditionalReview> additionalReviews;
            // Documents with no reviews from other recipients return just the user's own list.
            if (!additionalReviewsByDoc.TryGetValue(resp.PackageItem.Id, out additionalReviews))
                return allReviewers;
            // Reviews from others are matched by RecipientId only, so a reviewer the user already
            // added keeps the user's entry.
            allReviewers.AddRange(additionalReviews.Where(r => allReviewers.All(rev => rev.RecipientId != r.RecipientId)));
            return allReviewers;
        }
        internal static IEnumerable<PWDocResponseAdditionalReview> CreateAdditionalReviewInstances(IEnumerable<AdditionalReviewsInfo> reviews, IEnumerable<PWDocResponseAdditionalReview> additionalReviews, IDictionary<Guid, IncomingRecipientInfo> recipients, IDictionary<Guid, string> possibleResponses, string currentUser, bool currentUserResponded)
        {
            // Every non-deleted review's RecipientId must be a key in recipients, because the
            // indexer is used without a check.
            var reviewOwnersByResponse = reviews.Where(a => !a.IsDeleted).Select(a => new PWDocResponseAdditionalReview(a, currentUser, true, recipients[a.RecipientId], possibleResponses, currentUserResponded));
            var allReviewers = new List<PWDocResponseAdditionalReview>(reviewOwnersByResponse);
            if (additionalReviews == null)
                return allReviewers;
            // Unlike the other overload, a review from others is dropped only when both
            // RecipientId and AddedBy match an existing entry, and only reviews for known
            // recipients are kept.
            allReviewers.AddRange(additionalReviews.Where(r => recipients.ContainsKey(r.RecipientId) && !allReviewers.Any(rev => rev.RecipientId == r.RecipientId && rev.AddedBy == r.AddedBy)));
            return allReviewers;
        }
        internal PWDocResponseAdditionalReview(IncomingPackageItemResponseAdditionalReview a, string addedBy, bool isAddedByMe)
        {
            Id = a.Id;
            RecipientId = a.Recipient.Id;
            Comment = a.Comment;
            PersonEmail = a.Recipient.ProjectParticipant.UserInfo.Email;
            IsChangedAfterIncludeInResponse = a.IsChangedAfterIncludeInResponse;
            AddedBy = addedBy;
            IsAddedByMe = isAddedByMe;
            CommittedDate = a.CommitedDate;
            DueDate = a.ResponseDueDate;
            Attachments = a.Files.Select(f => new PWResponseAttachment
            {
                FileId = f.Id,
                FileInstanceId = f.File.Id,
                FileName = f.File.Name,
                TransmittalDocUri = new Uri(f.File.Url),
                FileType = PWHelper.GetFileType(f.File), 
                Size = f.File.Size
            }).ToArray();



            // With no response type, the response becomes an empty placeholder: empty Guid, empty
            // name, type None and sequence number -1.
            Response = new TransmittalResponse
            {
                Id = a.ResponseType == null ? Guid.Empty : a.ResponseType.Id,
                Name = (a.ResponseType == null) ? "" : a.ResponseType.Name,
                Type = (a.ResponseType == null) ? PWResponseType.None : a.ResponseType.Type.ToPWResponseType(),
                SequenceNumber = (a.ResponseType == null) ? -1 : a.ResponseType.SequenceNumber
            };

        }



        /// <summary>
        /// The name is resolved through possibleResponses rather than taken from the review, and
        /// SequenceNumber is left at its default.
        /// </summary>
        internal PWDocResponseAdditionalReview(AdditionalReviewsInfo a, string addedBy, bool isAddedByMe, IncomingRecipientInfo recipient, IDictionary<Guid, string> possibleResponses, bool parentAlreadyResponded)
        {
            Id = a.Id;
            RecipientId = a.RecipientId;
            Comment = a.Comment;
            PersonEmail = recipient.PersonEmail;
            IsChangedAfterIncludeInResponse = a.IsChangedAfterIncludeInResponse;
            AddedBy = addedBy;
            IsAddedByMe = isAddedByMe;
            CommittedDate = a.CommitedDate;
            DueDate = a.ResponseDueDate;
            Attachments = a.Files.Select(f => new PWResponseAttachment
            {
                FileId = f.Id,
                FileInstanceId = f.File.Id,
                FileName = f.File.Name,
                TransmittalDocUri = new Uri(f.File.Url),
                FileType = PWHelper.GetFileType(f.File), 
                Size = f.File.Size
            }).ToArray();

            bool respondedEarlier = CommittedDate.HasValue;
            // A response is not required when no type was chosen, or when the owning recipient has
            // already responded and this reviewer had not committed. For example, if the parent
            // has responded and CommittedDate is null, the result is NotRequired even if a type is
            // set; a committed review keeps its type.
            bool notRequired = a.ResponseType == null || (parentAlreadyResponded && !respondedEarlier);

            Response = new TransmittalResponse
            {
                Id = notRequired ? Guid.Empty : a.ResponseType.Id,
                Name = notRequired || !possibleResponses.ContainsKey(a.ResponseType.Id) ? "" : possibleResponses[a.ResponseType.Id],
                Type = notRequired ? PWResponseType.NotRequired : a.ResponseType.Type.ToPWResponseType()
            };
        }

        internal static IDictionary<Guid, ICollection<PWDocResponseAdditionalReview>> CollectAdditionalReviewsByDoc(ICollection<IncomingPackageRecipient> recipients)
        {
            // Each response is paired with its owner's email, which becomes AddedBy for every
            // review under that response.
            var a = recipients.SelectMany(rec => rec.Responses.Select(resp => new Tuple<IncomingPackageItemResponse, string>(resp, rec.ProjectParticipant.UserInfo.Email)));

            var reviewersGroupedByDoc = a
                .GroupBy(r => r.Item1.PackageItem.Id);

            // Results are keyed by package item Id. Only non-deleted reviews whose reviewer is in
            // the recipients collection are kept, and when several owners forward to the same
            // reviewer, the entry with the earliest DueDate wins. For example, due dates on the
            // 1st and the 5th keep the 1st.
            var allReviewers = reviewersGroupedByDoc.ToDictionary(r => r.Key,
                r => (ICollection<PWDocResponseAdditionalReview>)new List<PWDocResponseAdditionalReview>(r.SelectMany(
                    res => res.Item1.AdditionalReviews.Where(rew => !rew.IsDeleted && recipients.Any(rec => rec.Id == rew.Recipient.Id))
                        .Select(rew => new PWDocResponseAdditionalReview(rew, res.Item2, false)))
                    .GroupBy(rew => rew.RecipientId).Select(group => group.OrderBy(rew => rew.DueDate).First()))
            );
            return allReviewers;
        }


        internal static IEnumerable<PWDocResponseAdditionalReview> CollectAdditionalReviews(ItemInfo packageItem, IDictionary<Guid, IncomingRecipientInfo> recipients, IDictionary<Guid, string> possibleResponses)
        {
            // The returned set holds the recipients who are still pending, so a review's parent
            // counts as already responded when its owner is not in it.
            var respondedReceipients = CollectPendingResponders(packageItem, recipients);

            var allReviewers = packageItem.Responses.SelectMany(r => r.AdditionalReviews.Where(a => !a.IsDeleted && recipients.ContainsKey(a.RecipientId))
                .Select(a =>
                {
                    IncomingRecipientInfo addedBy;
                    // AddedBy becomes null when the owning recipient is not a known recipient.
                    recipients.TryGetValue(r.RecipientId, out addedBy);
                    return new PWDocResponseAdditionalReview(a, addedBy?.PersonEmail, false, recipients[a.RecipientId], possibleResponses, !respondedReceipients.Contains(r.RecipientId));
                }));
            return allReviewers;
        }

        private static HashSet<Guid> CollectPendingResponders(ItemInfo packageItem, IDictionary<Guid, IncomingRecipientInfo> recipients)
        {
            // The seed is every known, non-advisory recipient whose own response has no committed
            // date.
            HashSet<Guid> pendingResponders =
                new HashSet<Guid>(
                    packageItem.Responses.Where(r => !r.CommitedDate.HasValue && recipients.ContainsKey(r.RecipientId) && !recipients[r.RecipientId].IsAdvisoryRecipient).Select(r => r.RecipientId));
            // A breadth-first walk spreads pending status to reviewers forwarded to by pending
            // recipients. For example, if A is pending and A forwards uncommitted to B, who
            // forwards uncommitted to C, the result is {A, B, C}.
            Queue<Guid> pendingRespondersQueue = new Queue<Guid>(pendingResponders);
            while (pendingRespondersQueue.Any())
            {
                var recipientId = pendingRespondersQueue.Dequeue();
                // Only the first response found for a recipient is followed.
                var recipientResponse = packageItem.Responses.FirstOrDefault(r => r.RecipientId == recipientId);
                if (recipientResponse?.AdditionalReviews == null) continue;
                var pendingAdditionalReviewIds = recipientResponse.AdditionalReviews.Where(a => !a.CommitedDate.HasValue).Select(a => a.RecipientId).ToList();
                if (!pendingAdditionalReviewIds.Any())
                    continue;

                foreach (var review in pendingAdditionalReviewIds)
                {
                    // The set check stops the walk from re-queueing a reviewer, so forwarding
                    // loops end.
                    if (!pendingResponders.Contains(review))
                    {
                        pendingResponders.Add(review);
                        pendingRespondersQueue.Enqueue(review);
                    }
                }
            }
            return pendingResponders;
        }
    }
    #pragma warning restore 1591 // restores warning comments not documented
}
