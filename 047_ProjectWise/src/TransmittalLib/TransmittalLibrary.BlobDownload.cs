/*
 * Downloads a blob from a URL into a file in the user's temp folder, and polls a server operation
 * until it has a result. DownloadFile cleans the file name, picks a temp path that is free or can
 * be freed, then runs the download on a worker thread between two profiling milestones.
 * GetOrganizationWideRelatedItemsInfoAsync starts an operation on WsgClient and fetches its result
 * again every 300 ms while the result still carries a task id.
 */
namespace TransmittalLib
{
    using Microsoft.WindowsAzure.Storage.Blob;
    using System.Text.RegularExpressions;
    public partial class TransmittalLibrary
    {
        public async System.Threading.Tasks.Task<string> DownloadFile(string url, string name, System.Action<string, long, long> progressCallback = null, System.Nullable<System.Threading.CancellationToken> token = null)
        {
            // Each run of these characters, underscore included, becomes one underscore, so
            // "a<>b.txt" becomes "a_b.txt".
            string pattern = "([\\\\~#%&*{}/:<>?|\"_])+";
            string tempPath = System.IO.Path.GetTempPath();
            int i = -1;
            string path = "";
            // Tries up to 101 names: "x.pdf", then "x (1).pdf" through "x (100).pdf". A name is
            // used if no such file exists or the existing file could be deleted. If every name
            // fails, path keeps the last one tried.
            while (i++ < 100)
            {
                string nameTemp = Regex.Replace(name, pattern, "_");
                if (i > 0)
                    nameTemp = string.Format("{0} ({1}){2}", System.IO.Path.GetFileNameWithoutExtension(nameTemp), i, System.IO.Path.GetExtension(nameTemp));
                path = System.IO.Path.Combine(tempPath, nameTemp);
                if (System.IO.File.Exists(path))
                {
                    try
                    {
                        System.IO.File.Delete(path);
                        break;
                    }
                    catch (System.SystemException)
                    {
                    }
                }
                else
                {
                    break;
                }
            }
            CloudBlockBlob blob = new CloudBlockBlob(new System.Uri(url));
            blob.Properties.ContentType = "application/json";
            SetProfilingActionMilestone("DownloadFile: entry");
            // OpenOrCreate writes to the chosen path, which was freed above where possible.
            await System.Threading.Tasks.Task.Run(() => blob.DownloadToFile(path, System.IO.FileMode.OpenOrCreate, null, null, progressCallback, token)).ConfigureAwait(false);
            SetProfilingActionMilestone("DownloadFile: finish");
            return path;
        }

        public async System.Threading.Tasks.Task<BTSTypes.Operations.GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsync(string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int revision, string altExtId, System.Threading.CancellationToken ct)
        {
            System.Guid asyncId = this.WsgClient.Operations.StartGetOrganizationWideRelatedItemsInfo(externalId, type, revision, altExtId, null);
            BTSTypes.Operations.GetRelatedItemsInfoResponse result = this.WsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(asyncId, null);
            // A result with no TaskId is final. Task.Delay throws at once if ct is cancelled
            // during the wait.
            while (result.TaskId.HasValue && !ct.IsCancellationRequested)
            {
                await System.Threading.Tasks.Task.Delay(300, ct);
                result = this.WsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(asyncId, null);
            }
            // Reached when polling stops early on cancellation, so a pending result is never
            // returned.
            ct.ThrowIfCancellationRequested();
            return result;
        }
    }

    public class PackageId
    {
        public static PackageId Create(string bcKey, System.Guid id)
        {
            return new PackageId { BentleyConnectKey = bcKey, Id = id };
        }
        public string BentleyConnectKey;

        public System.Guid Id;
    }
}
