/*
 * Plain property classes describing a response: its comment, committed and due dates, type,
 * recipient, package item and attached files, plus participants with their accounts and owners.
 * AARAdditionalReview extends the base response shape with change, due-date and deletion flags,
 * and AARResponse holds a collection of them. Related records nest as objects, several carrying
 * only an Id.
 */
using System;
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    public class AARResponseBase
    {
        public Guid Id { get; set; }
        public string Comment { get; set; }
        public DateTime? CommitedDate { get; set; }
        public DateTime? DueDate { get; set; }
        public AARResponseType ResponseType { get; set; }
        public AARRecipientBase Recipient { get; set; }
        public AARPackageItem PackageItem { get; set; }
        public ICollection<AARResponseFile> Files { get; set; }
    }

    public class AARResponse : AARResponseBase
    {
        /// <summary>
        /// Each additional review is itself a full response shape, so it carries its own recipient,
        /// type and files.
        /// </summary>
        public ICollection<AARAdditionalReview> AdditionalReviews { get; set; }
    }

    public sealed class AARResponseFile
    {
        public Guid Id { get; set; }
        public AARFile File { get; set; }
    }

    public sealed class AARFile
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
    }

    public sealed class AARAdditionalReview : AARResponseBase
    {
        public bool? IsChangedAfterIncludeInResponse { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        /// <summary>
        /// A plain bool defaulting to false, unlike the nullable flag above.
        /// </summary>
        public bool IsDeleted { get; set; }
    }

    public sealed class AARPackageItem
    {
        public Guid Id { get; set; }
    }

    public sealed class AARResponseType
    {
        /// <summary>
        /// Unlike the other Id properties here, this one is nullable, so a response type may have
        /// no id.
        /// </summary>
        public Guid? Id { get; set; }
    }

    public sealed class AARParticipant
    {
        public Guid Id { get; set; }
        public string RoleTitle { get; set; }
        public AARAccount Account { get; set; }
    }

    public sealed class AARAccount
    {
        public string Name { get; set; }
        public string Surname { get; set; }
        public string Email { get; set; }
        public AAROwner Owner { get; set; }
    }

    public sealed class AAROwner
    {
        public string Name { get; set; }
    }
}
