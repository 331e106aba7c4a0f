/*
 * Sends the files of an outgoing transmittal package to the service, and fetches a package's cover
 * letter or contents file. UploadFiles runs a fixed sequence: it requests the package's folder and
 * item tree, exports the ProjectWise documents into a fresh temporary folder, and uploads the
 * exported files through UploadPWDocumentsToBlobStorageInParallel. It then links each uploaded
 * item to the items that reference it, passes the mappings to ProcessExternalFiles, and finally
 * deletes the temporary folder. Cancellation is checked between these stages. CancelIssue and the
 * two download methods each make one service call, and the download methods then hand the returned
 * URL and name to DownloadFile.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using BTSTypes;
using Newtonsoft.Json;
using Pw = BTSTypes.Operations;
using BRIRIBEX.Model.Enum;
using ProjectWise.Deliverables.Management.Client.Managed.RefHealing;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        public void UploadFiles(
            ILogContext logScope,
            PackageId transmittalUri,
            Dictionary<Guid, HashSet<Guid>> referencedBy,
            CancellationToken token)
        {
            logScope.Log("Client.OutgoingPackages.GetRequest ({0})", transmittalUri);
            // The projection asks only for what the export reads: each folder's name, type and
            // parent folder, and each item's id, type and origin file.
            var req = m_wsgClient.OutgoingPackages.GetRequest(
                transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new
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
            // The export below reads req.Response, so this request has to be executed before it.
            m_wsgClient.ExecuteMultipartRequest(new[] { req });
            token.ThrowIfCancellationRequested();

            string folderPath = null;

            try
            {
                // A new GUID-named subfolder keeps each call's exported files apart. folderPath is
                // set inside the try, so the finally block can clean up once it has a value.
                folderPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(folderPath);

                List<ProjectWiseFileExport.Result> exportResult;

                try
                {
                    // A PwException from the export is rewrapped as an ExceptionForDisplay with a
                    // resource message, keeping the original as the inner exception.
                    exportResult = ProjectWiseFileExport.Export(logScope.CreateScope("ProjectWiseFileExport.Export ({0})", folderPath), GetActiveProjectWiseDatasource(), folderPath, req.Response, true);
                }
                catch (PwException ex)
                {
                    throw new ExceptionForDisplay(Properties.Resources.ErrorFailedToExportFiles, ex.Message, ex);
                }

                List<Pw.ExternalFileMapping> result;

                try
                {
                    // Reading .Result blocks until every upload finishes, and any failure arrives
                    // wrapped in an AggregateException.
                    result = this.UploadPWDocumentsToBlobStorageInParallel(logScope, transmittalUri.BentleyConnectKey, exportResult, token).Result;
                }
                catch (AggregateException ex)
                {
                    // The type check is exact, so only a plain ExceptionForDisplay is unwrapped
                    // and thrown on its own. Any other mix of failures rethrows the whole
                    // aggregate unchanged.
                    var innerEx = ex.InnerExceptions.FirstOrDefault(exx => exx.GetType() == typeof(ExceptionForDisplay));
                    if (innerEx != null)
                    {
                        throw innerEx;
                    }

                    throw;
                }

                token.ThrowIfCancellationRequested();

                // referencedBy maps a document's PwGuid to the PwGuids of the masters that
                // reference it. For example, if referencedBy[B] = {A} and A was exported as
                // package item 7, then B's mapping gets AddReferenceOf(7). An item with no export
                // result, or a master that was not exported, adds nothing.
                foreach (Pw.ExternalFileMapping packageItem in result)
                {
                    ProjectWiseFileExport.Result pwItemExportedFile = exportResult.FirstOrDefault(x => x.PackageItemId == packageItem.PackageItemId);
                    HashSet<Guid> references;
                    if (pwItemExportedFile != null && referencedBy.TryGetValue(pwItemExportedFile.PwGuid, out references))
                    {
                        foreach (Guid pwMaster in references)
                        {
                            ProjectWiseFileExport.Result masterExportedFile = exportResult.FirstOrDefault(x => x.PwGuid == pwMaster);
                            if (masterExportedFile != null)
                            {
                                packageItem.AddReferenceOf(masterExportedFile.PackageItemId);
                            }
                        }
                    }
                }

                token.ThrowIfCancellationRequested();

                // When nothing was uploaded, the service call is skipped.
                if (result.Count > 0)
                {
                    logScope.Log("Client.Operations.ProcessExternalFiles ({0})", transmittalUri);
                    m_wsgClient.Operations.ProcessExternalFiles(transmittalUri.BentleyConnectKey, transmittalUri.Id, result);
                }
            }
            finally
            {
                // A failure while deleting is only logged. This keeps it from hiding an exception
                // thrown in the try block and from failing an upload that succeeded.
                try
                {
                    if (!string.IsNullOrEmpty(folderPath))
                    {
                        logScope.Log("Directory.Delete ({0})", folderPath);
                        Directory.Delete(folderPath, true);
                    }
                }
                catch (Exception ex)
                {
                    logScope.Log(ex.ToString());
                }
            }
        }

        public void CancelIssue(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.CancelIssue ({0})", transmittalUri);
            m_wsgClient.Operations.CancelIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }

        public string DownloadCoverLetter(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.OutgoingPackages.Get ({0})", transmittalUri);
            // Only the cover letter's URL and name are requested. DownloadFile's return value is
            // passed straight back to the caller.
            var req = m_wsgClient.OutgoingPackages.Get(
                transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new
                {
                    CoverLetterFile = new
                    {
                        x.CoverLetterFile.Url,
                        x.CoverLetterFile.Name
                    }
                });
            return DownloadFile(logScope, new DownloadFileUri(req.CoverLetterFile.Url), req.CoverLetterFile.Name);
        }

        public string DownloadPackageContentsFile(ILogContext logScope, PackageId transmittalUri, bool isIncoming)
        {
            // The milestones split the timing between the service call that returns the file URL
            // and the download itself. isIncoming is passed through unchanged to select the
            // package direction.
            this.SetProfilingActionMilestone("DownloadPackageContentsFile: start");

            BTSTypes.File req = m_wsgClient.Operations.GetPackageContentsFile(transmittalUri.BentleyConnectKey, transmittalUri.Id, isIncoming);
            this.SetProfilingActionMilestone("DownloadPackageContentsFile: got file url");

            string res = DownloadFile(logScope, new DownloadFileUri(req.Url), req.Name);
            this.SetProfilingActionMilestone("DownloadPackageContentsFile: download finished");

            return res;
        }
    }
}
