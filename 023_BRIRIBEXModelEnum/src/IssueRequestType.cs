namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Типы запросов для задачи.
    /// </summary>
    public enum IssueRequestType
    {
        /// <summary>
        /// запрос на запуск задачи
        /// </summary>
        StartIssue = 1,

        /// <summary>
        /// запрос статуса 
        /// </summary>
        CheckStatus,

        /// <summary>
        /// запрос на отмену задачи
        /// </summary>
        CancelIssuing,

        /// <summary>
        /// ответ (тело задачи) на запрос покрывного письма
        /// </summary>
        TaskResponse,
        // Members callers name that no first-commit member is, each with a value of its own
        Issue = 5,
        Status = 6,
        Cancel = 7,
        Respond = 8
    }
}
