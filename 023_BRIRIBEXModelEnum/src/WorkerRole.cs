/*
 * Worker roles stored as ints 1 to 8; no member uses 5, and 0 names none.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum WorkerRole : int
    {
        CompressedFileProcessor = 1,
        CommunicationDispatcher = 2,
        CoverLetterGenerator = 3,
        DashboardCrawler = 4,
        PackageCompressor = 6,
        ServiceBackgroundProcessor = 7,
        SchedulerDispatcher = 8
    }
}
