/*
 * Contract for work that TaskFactory.StartJob runs as one tracked task.
 */
namespace Bentley.CONNECT.Analytics.UploadService
    {
    interface IPluginJob
        {
        void Execute (object state);
        }
    }
