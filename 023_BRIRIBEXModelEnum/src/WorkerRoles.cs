/*
 * Background worker roles, each tied to a fixed numeric value.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum WorkerRoles
    {
        CompressedFileProcessor = 1,
        CommunicationDispatcher = 2,
        CoverLetterGenerator = 3,
        DashboardCrawler = 4,
        /// <summary>
        /// Value 5 is skipped, so the numbering jumps from 4 to 6.
        /// </summary>
        PackageCompressor = 6,
        ServiceBackgroundProcessor = 7,
        SchedulerDispatcher = 8
    }
}
