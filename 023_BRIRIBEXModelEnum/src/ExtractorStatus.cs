namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Заголовки сообщений о состоянии задач.
    /// </summary>
    public enum ExtractorStatus
    {
        /// <summary>
        /// задача выполняется
        /// </summary>
        ToDo = 0,

        /// <summary>
        /// задача окончилась
        /// </summary>
        Done = 2,

        /// <summary>
        /// задача окончилась неудачей
        /// </summary>
        Failed = 3,

        /// <summary>
        /// задача отменена
        /// </summary>
        Cancelled = 4,
    }
}
