/*
 * Uploads the files of an outgoing package. UploadFiles reads the package's folders and items from
 * the WSG service, exports the matching ProjectWise documents into a temporary folder, uploads
 * them in parallel, links items that reference each other using the caller's map, and submits all
 * mappings in one operation. The remaining methods reuse the same WsgClient to cancel an issue,
 * download the cover letter or contents file, or ask the service to import package contents or
 * responses into a local folder. Downloads block on DownloadFile and return the path it produces.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ProjectWise.Managed.API.Extensions;
using System.Linq;
using BTSTypes;
using WSGSharp;
using ProjectWise;
using System.Threading.Tasks;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// referencedBy is keyed by a ProjectWise document GUID whose value set holds other
        /// document GUIDs. cancelationToken is a key into Helpers.CancelationTokens, not a token
        /// itself.
        /// </summary>
        public void UploadFiles(PackageId transmittalUri, Dictionary<Guid, HashSet<Guid>> referencedBy, Guid cancelationToken)
        {
            var cancelationTokenSrc = Helpers.CancelationTokens.Get(cancelationToken);
            // An unregistered key fails here, before any network call or temp folder is created.
            if (!cancelationTokenSrc.HasValue)
            {
                throw new ArgumentException("task");
            }
            var cancelationTokenResult = cancelationTokenSrc.Value;

            // Only the fields the export needs are requested: folder names and types, parent
            // folder, and each item's origin file details.
            var transmittalRequest = WsgClient.OutgoingPackages.GetRequest(transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new
            {
                Folders = x.Folders.Select(f => new
                {
                    f.Name,
                    f.Type,
                    ParentFolder = new
                    {
                        f.ParentFolder.Name,
                        f.ParentFolder.Type
                    },
                    Items = f.Items.Select(i => new
                    {
                        i.Id,
                        i.Type,
                        OriginFile = new
                        {
                            i.OriginFile.SourceType,
                            i.OriginFile.Url,
                            i.OriginFile.Name,
                            i.OriginFile.Revision
                        }

                    })
                })
            });
            // The request is executed here. Its Response, read by the export below, is only
            // available after this call.
            WsgClient.ExecuteMultipartRequest(new[] { transmittalRequest }, null);
            cancelationTokenResult.ThrowIfCancellationRequested();
            
            string exportTempFolder = null;
            try
            {
                // A new GUID subfolder keeps concurrent uploads from writing into the same
                // directory.
                exportTempFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(exportTempFolder);
                List<RefHealing.ProjectWiseFileExport.Result> exportResult;
                try
                {
                    exportResult = RefHealing.ProjectWiseFileExport.Export(Datasource.CreateFromActive(), exportTempFolder, transmittalRequest.Response);
                }
                catch (PwException ex)
                {
                    // Wraps the ProjectWise error with a localized prefix and keeps the original
                    // as the inner exception.
                    throw new ExceptionForDisplay(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.ErrorFailedToExportFiles + "\r\n" + ex.Message, ex);
                }
                List<BTSTypes.Operations.ExternalFileMapping> packageItemIdToNewFileIds = new List<BTSTypes.Operations.ExternalFileMapping>(exportResult.Count);

                // At most six uploads run at once. The shared list is appended under a lock, so
                // its order follows completion order, not export order.
                Parallel.ForEach(exportResult, new ParallelOptions() { MaxDegreeOfParallelism = 6, CancellationToken = cancelationTokenResult }, (exp) => {
                    cancelationTokenResult.ThrowIfCancellationRequested();
                    // Result blocks the worker thread until the upload finishes. A failed upload
                    // surfaces from Parallel.ForEach as an AggregateException.
                    var newFileId = Helpers.FileUploader.UploadFile(WsgClient, transmittalUri.BentleyConnectKey, Path.GetFileName(exp.path), exp.path, cancelationTokenResult).Result;

                    var packageItemIdToFileToLink = new BTSTypes.Operations.ExternalFileMapping() { PackageItemId = exp.packageItemId, FileId = newFileId };
                    lock (packageItemIdToNewFileIds)
                    {
                        packageItemIdToNewFileIds.Add(packageItemIdToFileToLink);
                    }
                });

                cancelationTokenResult.ThrowIfCancellationRequested();
                // Each document the uploaded file points to is turned into a package-item
                // reference, but only if that document was also exported. Example: if A maps to
                // {B, C} and only B was exported, A's mapping gets B's packageItemId and C is
                // dropped.
                foreach (var packageItem in packageItemIdToNewFileIds)
                {
                    // Linear search over the export results for each mapping, so the cost grows
                    // with the square of the item count.
                    var uploadedFile = exportResult.FirstOrDefault(x => x.packageItemId == packageItem.PackageItemId);

                    HashSet<Guid> referencedPwFiles;
                    if (uploadedFile != null && referencedBy.TryGetValue(uploadedFile.pwGuid, out referencedPwFiles))
                    {
                        foreach (var pwRef in referencedPwFiles)
                        {
                            var transmittedReference = exportResult.FirstOrDefault(x => x.pwGuid == pwRef);
                            if (transmittedReference != null)
                            {
                                // Resolve reference
                                packageItem.AddReferenceOf(transmittedReference.packageItemId);
                            }
                        }
                    }
                }

                cancelationTokenResult.ThrowIfCancellationRequested();
                // Skips the service call when the export produced nothing to upload.
                if (packageItemIdToNewFileIds.Count > 0)
                {
                    //  if we ever place a limit on the number of package items that can be uploaded at once then we will need to
                    //  iterate over the items in packageItemIdToNewFileIds and break them into groups of max limit like we do in our web stuff
                    WsgClient.Operations.ProcessExternalFiles(transmittalUri.BentleyConnectKey, transmittalUri.Id, packageItemIdToNewFileIds, null);
                }
            }
            finally
            {
                // Cleanup errors are swallowed so they never replace the method's own exception or
                // result.
                try
                {
                    // Stays null if the failure happened before the folder path was assigned.
                    if (!String.IsNullOrEmpty(exportTempFolder))
                    {
                        // Recursive delete removes the exported copies along with the folder.
                        Directory.Delete(exportTempFolder, true);
                    };
                }
                catch { }
            }
        }

        public void CancelIssue(PackageId transmittalUri)
        {
            WsgClient.Operations.CancelIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id, null);
        }

        public string DownloadCoverletter(PackageId transmittalUri)
        {
            var transmittal = WsgClient.OutgoingPackages.Get(transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new
            {
                CoverLetterFile = new
                {
                    x.CoverLetterFile.Url,
                    x.CoverLetterFile.Name,
                }
            }
            );
            // Blocks until the download completes and returns the path that DownloadFile produces.
            return DownloadFile(transmittal.CoverLetterFile.Url, transmittal.CoverLetterFile.Name).Result;
        }

        public string DownloadPackageContentsFile(PackageId transmittalUri, bool isIncoming)
        {
            // The milestones separate the URL lookup time from the download time when profiling.
            SetProfilingActionMilestone("DownloadPackageContentsFile: start");
            var file = WsgClient.Operations.GetPackageContentsFile(transmittalUri.BentleyConnectKey, transmittalUri.Id, isIncoming);
            SetProfilingActionMilestone("DownloadPackageContentsFile: got file url");
            var filePath = DownloadFile(file.Url, file.Name).Result;
            SetProfilingActionMilestone("DownloadPackageContentsFile: download finished");
            return filePath;
        }

        public bool PrepareToImportPackage(PackageId transmittalUri, string importFolderPath, bool isIncoming)
        {
            var items = WsgClient.Operations.ImportPackageContents(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, null);
            // Only reports whether the service returned a result. The returned items themselves
            // are discarded.
            return null != items;
        }

        public bool PrepareToImportResponses(PackageId transmittalUri, string importFolderPath, bool isIncoming)
        {
            var responses = WsgClient.Operations.ImportPackageResponses(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, null);
            // Same pattern as PrepareToImportPackage: true whenever the responses call returned a
            // non-null value.
            return null != responses;
        }

        public string DownloadPackageFile(string url, string name)
        {
            return DownloadFile(url, name).Result;
        }
    }
}
