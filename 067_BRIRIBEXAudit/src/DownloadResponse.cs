/*
 * Audit payloads for file downloads. DownloadContent holds the shared file details, and each
 * subclass adds the question or answer file id for its context; DownloadResponse adds nothing.
 */
namespace BRIRIBEX.Audit
{
    public class DownloadCorrAnswerFile : DownloadContent, IBtsAuditEntity
    {
        public System.Guid AnswerFileId { get; set; }
    }

    public class DownloadCorrQuestionFile : DownloadContent, IBtsAuditEntity
    {
        public System.Guid QuestionFileId { get; set; }
    }

    /// <summary>
    /// Also found by the deserializer under its own name, so a record typed DownloadContent binds
    /// to just these fields.
    /// </summary>
    public class DownloadContent :  IBtsAuditEntity
    {
        public System.Guid FileId { get; set; }
        public string FileUrl { get; set; }
        public BRIRIBEX.Model.Enum.FileType? FileType { get; set; }
        public int Revision { get; set; }
        public string FileName { get; set; }
        public long Size { get; set; }
    }

    public class DownloadResponse : DownloadContent, IBtsAuditEntity
    {
    }

    public class DownloadRFIQuestionFile : DownloadContent, IBtsAuditEntity
    {
        public System.Guid QuestionFileId { get; set; }
    }

    public class DownloadRFIAnswerFile : DownloadContent, IBtsAuditEntity
    {
        public System.Guid AnswerFileId { get; set; }
        /// <summary>
        /// The answer iteration that the downloaded file belongs to.
        /// </summary>
        public int AnswerIteration { get; set; }

    }
}
