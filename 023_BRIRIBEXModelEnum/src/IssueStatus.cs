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
        // Members callers name that no first-commit member is, each with a value of its own
        Cancelled = 31,
        CLOSED = 32,
        CODED = 33,
        Answered = 34,
        Superseded = 35
    }
}
