/*
 * Downloads package files into the ProjectWise temp directory and creates or updates file bindings
 * on the service. DownloadPackageFiles looks up a registered cancellation token by Guid, runs
 * DownloadFile for each distinct URL, and maps each URL to its local path. SetFileBindings sends
 * creates and updates in one multipart request and reads the ids of new bindings from the executed
 * requests afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using BRIRIBEX.Model.Enum;
using ProjectWise;
using TransmittalLib.Helpers;
using TransmittalTypes;
using Task = System.Threading.Tasks.Task;

namespace TransmittalLib
{
    using BTSTypes.Operations;

    public partial class TransmittalLibrary
    {
        public Dictionary<string, string> DownloadPackageFiles(List<Tuple<string, string>> listOfFiles, Guid cancelationToken,
            Action<string, long, long> progressCallback)
        {
            // The Guid must be registered with CancelationTokens; an unknown Guid throws
            // ArgumentException before any download starts.
            var token = CancelationTokens.Get(cancelationToken);
            if(!token.HasValue)
                throw new ArgumentException("task");

            var ct = token.Value;
            var dict = new Dictionary<string, string>();
            try
            {
                Parallel.ForEach(listOfFiles, new ParallelOptions()
                {
                    MaxDegreeOfParallelism = 10, CancellationToken = ct
                }, (file) =>
                {
                    // The check and the download both run under the lock on dict. A URL (Item1)
                    // listed twice is therefore downloaded only once, and Item2 supplies the local
                    // file name.
                    lock (dict)
                    {
                        if (!dict.ContainsKey(file.Item1))
                        {
                            dict.Add(file.Item1, DownloadFile(file.Item1, file.Item2, progressCallback, ct).Result);
                        }
                    }
                });
            }
            catch (AggregateException ae)
            {
                // Handle rethrows any inner exception whose own InnerException is not a
                // TaskCanceledException; the others are swallowed, and the files downloaded so far
                // are returned.
                ae.Handle((ex) => { return ex.InnerException is TaskCanceledException; });
            }

            return dict;
        }

        /// <summary>
        /// Maps each FileId to its binding id. Existing bindings (non-empty BindId) map to that id
        /// right away; new ones get their id from the service response after execution. A FileId
        /// that appears twice makes Dictionary.Add throw.
        /// </summary>
        public Dictionary<Guid, Guid> SetFileBindings(List<FileBindingInfo> fileBindings)
        {
            var ret = new Dictionary<Guid, Guid>();
            var newFileBindings = new Dictionary<Guid, WSGSharp.ICreateRequestMessage<FileBinding>>();
            var requests = new List<WSGSharp.ICrudRequestMessage>();

            foreach (var fileBinding in fileBindings)
            {
                if (fileBinding.BindId == Guid.Empty)
                {
                    var getBindingsRequest = WsgClient.FileBindings.CreateRequest(fileBinding.RepositoryId,
                                                 fileBinding.FileId, fileBinding.PWId.ToString(),
                                                 BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal, false,
                                                 fileBinding.VersionNo);
                    newFileBindings.Add(fileBinding.FileId, getBindingsRequest);
                }
                else
                {
                    var request = WsgClient.FileBindings.UpdateRequest(fileBinding.RepositoryId,
                        fileBinding.BindId, new FileBinding()
                        {
                            BindingUrl = fileBinding.PWId.ToString(),
                            Revision = fileBinding.VersionNo
                        }, x => new { x.BindingUrl, x.Revision });
                    requests.Add(request);
                    ret.Add(fileBinding.FileId, fileBinding.BindId);
                }
            }

            // Update requests come first in the batch, followed by creates.
            requests.AddRange(newFileBindings.Values);
            WsgClient.ExecuteMultipartRequest(requests);

            foreach (var item in newFileBindings)
            {
                // Response is read only after ExecuteMultipartRequest has run, so this loop must
                // stay after the execute call.
                ret.Add(item.Key, item.Value.Response.Id);
            }

            return ret;
        }

        /// <summary>
        /// Downloads url into memory, writes the bytes to a unique file derived from name in the
        /// datasource temp directory, and returns the full path.
        /// </summary>
        private async Task<string> DownloadFile(string url, string name, Action<string, long, long> progressCallback, CancellationToken? token = null)
        {
            var req = new TransmittalDownloadClient()
            {
                UseDefaultCredentials = true
            };
            byte[] response;

            if (progressCallback != null)
            {
                ValueWrapper<long?> length = new ValueWrapper<long?>();
                // The reported total uses length.Value when it holds a value and falls back to the
                // client's TotalBytesToReceive otherwise.
                req.DownloadProgressChanged += (s, e) => progressCallback(name, e.BytesReceived, length.Value ?? e.TotalBytesToReceive);
                response = await req.DownloadDataTaskAsync(new Uri(url), token, length); 
            }
            else
            {
                response = await req.DownloadDataTaskAsync(new Uri(url), token);
            }
           var fileName = ProjectWise.Datasource.CreateFromActive().TempDirectory.GetUniqueFile(name);
            fileName.Create().Close();
            // The file was created empty and closed just before this line; it is now opened for
            // asynchronous writing with a 3 MiB buffer and FileShare.None.
            using (var stream = new TaskFileStream(fileName.PathName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None, 3145728, true))
            {
                await stream.WriteAsync(response, 0, response.Length);
            }
            return fileName.PathName;
        }
    }
}
