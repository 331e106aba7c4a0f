namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Состояние обработки запроса задачи.
    /// </summary>
    public enum IssueReceiptState
    {
        /// <summary>
        /// задача выполняется
        /// </summary>
        InProgress = 1,

        /// <summary>
        /// задача выполнена
        /// </summary>
        Done,

        /// <summary>
        /// задача прервалась с ошибкой
        /// </summary>
        Failed
    }
}
