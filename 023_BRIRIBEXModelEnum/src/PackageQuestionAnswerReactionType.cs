namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerReactionType : int
    {
        Accepted = 1,
        Rejected = 2,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Accept = Accepted,
        Approve = Accepted,
        Reject = Rejected,
    }
}
