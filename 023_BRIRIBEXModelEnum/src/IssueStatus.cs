namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Состояния выдачи перевозки документов.
    /// </summary>
    public enum IssueStatus
    {
        /// <summary>
        /// документы не выданы
        /// </summary>
        NotIssued = 1,

        /// <summary>
        /// документы уже выдаются
        /// </summary>
        BeingIssued,

        /// <summary>
        /// документы выданы
        /// </summary>
        Issued,

        /// <summary>
        /// документы отправлены на рассмотрение
        /// </summary>
        SentForReview,

        /// <summary>
        /// документы отозваны
        /// </summary>
        Recalled,

        /// <summary>
        /// документы выданы и получатель уже отреагировал
        /// </summary>
        IssuedAndReacted,

        /// <summary>
        /// входящий пакет получен для рассмотрения
        /// </summary>
        ReceivedForReview,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12, H19).
        Issuing = BeingIssued,
        PackingIssuingInProgress = BeingIssued,
        InProgress = BeingIssued,
        Prepared = NotIssued,
        Rejected = NotIssued,
        Sent = SentForReview,
        ReviewInProgress = SentForReview,
        Received = ReceivedForReview,
        ReviewIsBeingSent = ReceivedForReview,
        RecalledFromReview = Recalled,
        IssuedAndResponded = IssuedAndReacted,
        Cancelled = 31,
        CLOSED = 32,
        Closed = CLOSED,
        CODED = 33,
        Answered = 34,
        Superseded = 35,
    }
}
