namespace BRIRIBEX.Model.Enum
{
	/// <summary>
	/// Типы задач.
	/// </summary>
	public enum IssueTaskType
	{
		/// <summary>
		/// проверка входных данных для рассылки
		/// </summary>
		DataValidation,

		/// <summary>
		/// обработка внешних по отношению к базе документов
		/// </summary>
		ProcessingExternalFiles,

		/// <summary>
		/// генерация покрывного письма
		/// </summary>
		CoverLetterGeneration,

		/// <summary>
		/// ожидание подтверждения действия с сервера
		/// </summary>
		WaitingForConfirmation,

		/// <summary>
		/// повторная генерация покрывного письма
		/// </summary>
		CoverLetterRegeneration,

		/// <summary>
		/// упаковка документов
		/// </summary>
		Compression,

		/// <summary>
		/// отправка документов
		/// </summary>
		Sending,

        /// <summary>
        /// нет доступных получателей
        /// </summary>
        RecipientsValidation,
	}
}
