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
        TaskResponse
    }
}
