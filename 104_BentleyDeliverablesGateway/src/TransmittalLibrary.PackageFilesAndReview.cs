/*
 * Downloads transmittal files, binds files to ProjectWise documents, passes review and issuing
 * operations to the WSG client, and turns organization-wide related-item data into ProjectWise
 * display records. DownloadPackageFiles runs up to ten parallel workers. Each worker goes through
 * the blocking DownloadFile wrapper into DownloadFileAsync, which tries the stored blob URL first
 * and, if needed, gets a fresh URL from RefreshFileUrl and tries once more.
 * GetTransmittalDocumentDisplayInfo runs the related-items query under a two-minute limit and maps
 * each transmittal through GetIdByUri, GetTransmittalStatus and GetPackageDirection. The int-keyed
 * public methods resolve the linked Connect project first and then call an overload that takes the
 * repository id.
 */
using Bentley.Deliverables.Gateway.Helpers;
using BTSTypes;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Bts = BTSTypes.Operations;
using Bts1 = BRIRIBEX.Model.Enum;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using static BTSTypes.Operations;
using Newtonsoft.Json;
using PackageDirection = Bentley.Deliverables.Gateway.TransmittalTypes.PackageDirection;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Downloads each listed file into the temporary directory and returns a map from file URI
        /// to saved path. The Guid is looked up in CancellationTokens, and a null lookup throws
        /// ArgumentException before any download starts. A URI listed more than once is kept only
        /// once. If cancellation stops the loop, the method returns quietly with whatever was
        /// already added, so callers must not assume every entry is present.
        /// </summary>
        public Dictionary<DownloadFileUri, string> DownloadPackageFiles(ILogContext logScope, List<Tuple<DownloadFileUri, string>> listOfFiles, Guid cancellationToken, Action<DownloadFileUri, long, long> progressCallback)
        {
            CancellationToken? token = CancellationTokens.Get(cancellationToken) ?? throw new ArgumentException("task");
            Dictionary<DownloadFileUri, string> downloadedItemsPath = new Dictionary<DownloadFileUri, string>();
            var directory = EnsureTempDirectory();
            try
            {
                // At most ten downloads run at once, and passing the token lets Parallel.ForEach
                // stop scheduling new items once it is cancelled.
                Parallel.ForEach(listOfFiles, new ParallelOptions() { MaxDegreeOfParallelism = 10, CancellationToken = token.Value }, file =>
                {
                    // This check skips a URI that an earlier item already saved. The download
                    // itself runs outside the lock, so other workers are not held up during I/O.
                    lock (downloadedItemsPath)
                    {
                        if (downloadedItemsPath.ContainsKey(file.Item1))
                        {
                            return;
                        }
                    }
                    var savedFilePath = DownloadFile(logScope, directory, file.Item1, file.Item2, false, progressCallback, true, token);
                    // Checked again because another worker may have saved the same URI while this
                    // one was downloading. In that case the earlier path is kept and this one is
                    // dropped, which also avoids the ArgumentException that Add would throw on a
                    // duplicate key.
                    lock (downloadedItemsPath)
                    {
                        if (downloadedItemsPath.ContainsKey(file.Item1))
                        {
                            return;
                        }
                        downloadedItemsPath.Add(file.Item1, savedFilePath);
                    }
                }
                );
            }
            catch (AggregateException ae)
            {
                // Handle swallows the aggregate only when every inner exception is a cancellation
                // or directly wraps one. If any other failure is present, Handle rethrows the
                // unhandled ones in a new AggregateException to the caller.
                ae.Handle((ex) =>
                {
                    return ex is OperationCanceledException || ex.InnerException is OperationCanceledException;
                });
            }
            catch (OperationCanceledException)
            {

            }

            return downloadedItemsPath;
        }

        /// <summary>
        /// Saves ProjectWise bindings for files of one Connect project in a single SaveFileBindings
        /// call and returns a map from file id to binding id. Entries that already have a BindId
        /// are updates and map to that id at once; the rest are creates and map to the ids returned
        /// in CreateResponses. A FileId that appears twice makes Dictionary.Add throw
        /// ArgumentException.
        /// </summary>
        public Dictionary<Guid, Guid> SetFileBindings(ILogContext logScope, List<FileBindingInfo> fileBindings)
        {
            var saveFileBindingsRequest = new SaveFileBindingsRequest();
            var idMap = new Dictionary<Guid, Guid>();

            string linkedProjectId = null;
            foreach (var fileBinding in fileBindings)
            {
                // The first non-null RepositoryId becomes the project for the whole batch. Any
                // later entry with a different id, including null, throws before anything is sent.
                if (linkedProjectId == null)
                {
                    linkedProjectId = fileBinding.RepositoryId;
                }
                else if (linkedProjectId != fileBinding.RepositoryId)
                {
                    throw new Exception("file binding from different project");
                }

                if (fileBinding.BindId != Guid.Empty)
                {
                    saveFileBindingsRequest.AddUpdateRequest(fileBinding.BindId, fileBinding.ProjectWiseId.ToString(), (int?)fileBinding.VersionNo);
                    idMap.Add(fileBinding.FileId, fileBinding.BindId);
                }
                else
                {
                    // New bindings are created as ProjectWiseExternal sources with the given
                    // version number, and their ids are known only from the response.
                    saveFileBindingsRequest.AddCreateRequest(fileBinding.FileId, fileBinding.ProjectWiseId.ToString(), Bts1.FileSourceType.ProjectWiseExternal, false, fileBinding.VersionNo);
                }
            }

            logScope.Log("Client.Operations.SaveFileBindings ({0})", linkedProjectId);
            var resp = m_wsgClient.Operations.SaveFileBindings(linkedProjectId, saveFileBindingsRequest);
            foreach (var bind in resp.CreateResponses)
            {
                idMap.Add(bind.Request.FileId, bind.Id);
            }

            return idMap;
        }

        /// <summary>
        /// Blocks until DownloadFileAsync completes. GetResult rethrows the task's exception as is,
        /// not wrapped in an AggregateException.
        /// </summary>
        private string DownloadFile(ILogContext logScope, TemporaryDirectory directory, DownloadFileUri fileUrl, string name, bool overwrite, Action<DownloadFileUri, long, long> progressCallback, bool defaultToCrud, CancellationToken? token = null)
        {
            return DownloadFileAsync(logScope, directory, fileUrl, name, overwrite, progressCallback, defaultToCrud, token).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Saves the file under a unique name in the directory and returns the path. With a stored
        /// URL, the blob is downloaded directly. With no URL, or after a storage failure when
        /// defaultToCrud is true, the URL is fetched again by document id and the method calls
        /// itself with defaultToCrud false, so a second storage failure is rethrown rather than
        /// retried.
        /// </summary>
        private async Task<string> DownloadFileAsync(ILogContext logScope, TemporaryDirectory directory, DownloadFileUri fileUrl, string name, bool overwrite, Action<DownloadFileUri, long, long> progressCallback, bool defaultToCrud, CancellationToken? token = null)
        {
            using IDisposable loggerScopeDisposable = m_logger.BeginScope("DownloadFileAsync");

            if (!String.IsNullOrEmpty(fileUrl.FileUrl))
            {
                var location = directory.GenerateUniqueFilePath(name, overwrite);

                SetProfilingActionMilestone("DownloadFile: entry");
                try
                {
                    // Progress is reported as bytes so far and total, tagged with the file URI so
                    // that a caller tracking many parallel files can tell them apart. A null token
                    // downloads with CancellationToken.None.
                    await DownloadFromCloud.DownloadBlobAsync(logScope.CreateScope("DownloadBlobAsync ({0})", location), fileUrl.FileUrl, location, (bytes, total) => { progressCallback?.Invoke(fileUrl, bytes, total); }, token ?? CancellationToken.None).ConfigureAwait(false);

                    SetProfilingActionMilestone("DownloadFile: finish");

                    return location;
                }
                catch (Microsoft.Azure.Storage.StorageException se)
                {
                    m_logger.LogWarning(se, "Error in DownloadFromCloud.DownloadBlobAsync");
                    //If it fails to download we will attempt a 2nd time using Crud
                    if (!defaultToCrud || (se.InnerException != null && se.InnerException is OperationCanceledException))
                    {
                        // The error is rethrown unchanged when fallback is off or the storage
                        // failure came from cancellation, so a cancelled download is not restarted
                        // through the refresh path.
                        throw;
                    }
                    else if (fileUrl.DocumentId == Guid.Empty)
                    {
                        // Without a document id the URL cannot be fetched again, so the storage
                        // failure is reported as a missing file; with an id, control falls through
                        // to the refresh below.
                        throw new FileNotFoundException();
                    }
                }
            }
            
            // This point is reached when there was no URL, or after a storage failure with
            // fallback on and a document id present. An empty id here means there is nothing to
            // download from.
            if (fileUrl.DocumentId == Guid.Empty)
            {
                throw new ArgumentException("Invalid Document id", nameof(fileUrl));
            }
            
            try
            {
                // The refreshed URL is stored on fileUrl so that the recursive call below
                // downloads from it. Any failure, including a missing item, is logged and reported
                // as FileNotFoundException.
                fileUrl.FileUrl = RefreshFileUrl(logScope, fileUrl);
            }
            catch (Exception e)
            {
                logScope.Log("Error refreshing the file uri - {0}", e.ToString());
                throw new FileNotFoundException();
            }

            // overwrite and defaultToCrud are both forced to false, so this attempt picks a fresh
            // unique path and does not fall back again after a storage error.
            return await DownloadFileAsync(logScope, directory, fileUrl, name, false, progressCallback, false, token).ConfigureAwait(false);
        }

        /// <summary>
        /// Looks up the package item by Connect key and document id, on the incoming or outgoing
        /// side according to IsIncoming, and asks only for the file's name, id and URL; it returns
        /// that URL. A missing outgoing item throws FileNotFoundException.
        /// </summary>
        private string RefreshFileUrl(ILogContext logScope, DownloadFileUri fileUrl)
        {
            BTSTypes.File file;
            if (!fileUrl.IsIncoming)
            {
                logScope.Log("Client.OutgoingPackageItems.Get ({0}, {1})", fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId);
                var outgoingItem = m_wsgClient.OutgoingPackageItems.Get(fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId, it => new { Name = it.File.Name, Id = it.File.Id, Url = it.File.Url });
                if (outgoingItem == null)
                {
                    throw new FileNotFoundException();
                }
                file = outgoingItem.File;
            }
            else
            {
                logScope.Log("Client.IncomingPackageItems.Get ({0}, {1})", fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId);
                file = m_wsgClient.IncomingPackageItems.Get(fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId, it => new { Name = it.File.Name, Id = it.File.Id, Url = it.File.Url }).File;
            }
            return file.Url;
        }

        /// <summary>
        /// Passes the package's Connect key and id straight to the issuing-status operation and
        /// returns its task list as is.
        /// </summary>
        public ICollection<BTSTypes.Operations.TaskInformation> CheckIssuingStatus(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.CheckIssuingStatus ({0})", transmittalUri);
            return m_wsgClient.Operations.CheckIssuingStatus(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }

        /// <summary>
        /// Sends the package to the given participant for review, with the comment, keyed by the
        /// package's Connect key and id.
        /// </summary>
        public void SendDraftForReview(ILogContext logScope, PackageId transmittalUri, Guid participantIdGuid, string comment)
        {
            logScope.Log("Client.Operations.SendForReview ({0}, {1})", transmittalUri, participantIdGuid);

            m_wsgClient.Operations.SendForReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, participantIdGuid, comment);
        }

        /// <summary>
        /// Sends the package back from review with the comment, keyed by the package's Connect key
        /// and id.
        /// </summary>
        public void RejectReviewedDraft(ILogContext logScope, PackageId transmittalUri, string comment)
        {
            logScope.Log("Client.Operations.RejectReview ({0})", transmittalUri);

            m_wsgClient.Operations.RejectReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, comment);
        }

        /// <summary>
        /// Calls the related-items operation. On any exception it logs a warning and makes the same
        /// call once more, and an exception from that second call goes to the caller.
        /// </summary>
        private async Task<GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(ILogContext logScope, string externalId, Bts1.FileSourceType type, int revision, string altExtId, CancellationToken ct)
        {
            try
            {
                return await m_wsgClient.Operations.GetOrganizationWideRelatedItemsInfoAsync(externalId, type, revision, altExtId);
            }
            catch (Exception ex)
            {
                m_logger.LogWarning(ex, "Error in GetRelatedItemsInfoAsync, retrying with only justification info");
                return await m_wsgClient.Operations.GetOrganizationWideRelatedItemsInfoAsync(externalId, type, revision, altExtId);
            }
        }

        /// <summary>
        /// Builds the ProjectWise view of a document's transmittals and responses across the
        /// organization. If the query has not finished within two minutes, the result comes back
        /// with only WasCanceled set. A failure of the query itself is not caught here and comes
        /// out of the wait as an AggregateException.
        /// </summary>
        public PWDocumentDisplayInfo GetTransmittalDocumentDisplayInfo(ILogContext logScope, Guid documentId, int revision, Guid altDocId)
        {
            var dataSource = GetActiveProjectWiseDatasource();
            var resp = new PWDocumentDisplayInfo();
            var ts = new CancellationTokenSource();
            ts.CancelAfter(TimeSpan.FromMinutes(2));
            // The alternative document id is sent only when it is set; Guid.Empty is sent as null.
            var task = Task.Run(() => GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(logScope, documentId.ToString(), Bts1.FileSourceType.ProjectWiseExternal, revision, altDocId != Guid.Empty ? altDocId.ToString() : null, ts.Token), ts.Token);
            try
            {
                // A firing token ends this wait with OperationCanceledException, which the catch
                // turns into a cancelled result.
                task.Wait(ts.Token);
            }
            catch (OperationCanceledException)
            {
                resp.WasCanceled = true;
                return resp;
            }
            var info = task.Result;
            var transmittals = info.Transmittals;
            var allTransmittals = new List<PWTransmittalDashboardInfo>();
            var projectIdMap = new Dictionary<string, int>();
            foreach (var prUriTransmittals in transmittals)
            {
                // Transmittals whose project URI GetIdByUri maps to -1 are dropped, and so are
                // attachment entries. The rest become dashboard rows whose status and direction
                // both come from Direction; for example, Incoming gives status Submittal and
                // direction Incoming.
                var pwPrId = GetIdByUri(dataSource, prUriTransmittals.PrUri, projectIdMap);
                if (pwPrId != -1)
                {
                    if (prUriTransmittals.IsAttachment)
                    {
                        continue;
                    }
                    var transmittal = new PWTransmittalDashboardInfo(GetTransmittalStatus(prUriTransmittals.Direction))
                    {
                        PwPrId = pwPrId,
                        BentleyConnectKey = prUriTransmittals.PrUri,
                        Id = prUriTransmittals.Id,
                        Code = prUriTransmittals.Code,
                        Name = prUriTransmittals.Name,
                        IssueDate = prUriTransmittals.IssueDate,
                        Type = prUriTransmittals.Type,
                        PurposeName = prUriTransmittals.PurposeName,
                        PackageDirection = GetPackageDirection(prUriTransmittals.Direction)
                    };
                    allTransmittals.Add(transmittal);
                }
            }
            resp.Transmittals = allTransmittals.ToArray();

            var allResponses = info.Responses;
            // A null response list is treated as empty, so Responses is set to an empty array
            // rather than left null.
            if (allResponses == null)
            {
                allResponses = Array.Empty<ResponseInfo>();
            }
            var pwAllResponses = new List<PWDocResponse>();
            foreach (var eachResponse in allResponses)
            {
                // The response type comes from Type when it is present. Otherwise it comes from
                // Reaction: Accepted gives Approved and any other reaction gives Rejected. With
                // neither, it is None; for example, Type null and Reaction Rejected gives
                // Rejected. Attachments stays null when the service sent none, and the recipient
                // value fills both EbPersonUri and PersonEmail.
                var pwEachResponse = new PWDocResponse
                {
                    Response = new TransmittalResponse() { Name = eachResponse.Name, Type = eachResponse.Type != null ? (PWResponseType)eachResponse.Type.Value.ToPWResponseType() : eachResponse.Reaction != null ? (eachResponse.Reaction == Bts1.PackageQuestionAnswerReactionType.Accepted ? PWResponseType.Approved : PWResponseType.Rejected) : PWResponseType.None },
                    EbTransmittalId = eachResponse.TrId,
                    PackageItemId = eachResponse.ItemId,
                    EbPersonUri = eachResponse.Recipient,
                    Optional = eachResponse.Optional,
                    Comment = eachResponse.Comment,
                    ResponseDate = eachResponse.ReceiveDate,
                    Attachments = eachResponse.Attachments?.Select(f => new PWResponseAttachment { FileName = f.Name, PWAttachmentGuid = Helpers.PWHelper.GetPWDocId(f.ExternalId) }).ToArray(),
                    PersonEmail = eachResponse.Recipient,
                    ResponseId = eachResponse.Id
                };
                pwAllResponses.Add(pwEachResponse);
            }
            resp.Responses = pwAllResponses.ToArray();

            return resp;
        }

        /// <summary>
        /// Maps the service direction one to one onto the gateway's own enum; any other value
        /// throws ArgumentException.
        /// </summary>
        private PackageDirection GetPackageDirection(BTSTypes.Operations.PackageDirection direction)
        {
            switch (direction)
            {
                case BTSTypes.Operations.PackageDirection.Draft:
                    return PackageDirection.Draft;
                case BTSTypes.Operations.PackageDirection.Incoming:
                    return PackageDirection.Incoming;
                case BTSTypes.Operations.PackageDirection.Outgoing:
                    return PackageDirection.Outgoing;
                default:
                    throw new ArgumentException($"Unrecognized package direction type", nameof(direction));
            }
        }

        /// <summary>
        /// Gives the dashboard status for a direction: Draft stays Draft, Incoming becomes
        /// Submittal and Outgoing becomes DispatchCompleted. Any other value throws
        /// ArgumentException.
        /// </summary>
        private TransmittalStatuses GetTransmittalStatus(BTSTypes.Operations.PackageDirection direction)
        {
            switch (direction)
            {
                case BTSTypes.Operations.PackageDirection.Draft:
                    return TransmittalStatuses.Draft;
                case BTSTypes.Operations.PackageDirection.Incoming:
                    return TransmittalStatuses.Submittal;
                case BTSTypes.Operations.PackageDirection.Outgoing:
                    return TransmittalStatuses.DispatchCompleted;
                default:
                    throw new ArgumentException($"Unrecognized package direction type", nameof(direction));
            }
        }

        /// <summary>
        /// Resolves the ProjectWise project id to its Connect project id and linked project Guid.
        /// It then calls the overload that takes them, under a log scope tagged with the project.
        /// </summary>
        public PWInternalParticipantPermissions GetTransmittalsProjectParticipantsPermissions(ILogContext logScope, int projectId)
        {
            var repositoryId = GetExistingBcProjectId(projectId, out var linkedProjectId);

            return GetTransmittalsProjectParticipantsPermissions(logScope.CreatePWProjectScope("GetTransmittalsProjectParticipantsPermissions", projectId), repositoryId, linkedProjectId);
        }

        /// <summary>
        /// Returns the project's active participants converted for ProjectWise, or null when no
        /// project has the given URI; SingleOrDefault throws if more than one does. Participants
        /// and Roles are empty arrays in every result from this method.
        /// </summary>
        public PWInternalParticipantPermissions GetTransmittalsProjectParticipantsPermissions(ILogContext logScope, string repositoryId, Guid linkedProjectId)
        {
            logScope.Log("Client.Projects.GetAll ({0})", repositoryId);

            var trProject = m_wsgClient.Projects.GetAll(repositoryId, x => new { ProjectManager = x.ProjectManager.UserInfo.Email, Participants = x.ProjectParticipants.Select(pp => new { pp = pp, UserInfo = pp.UserInfo }) }, x => x.Uri == repositoryId).SingleOrDefault();

            if (trProject == null) { return null; }

            // The manager's email is passed to each conversion. It is null when the project has no
            // manager or the manager has no user info.
            var projectManager = trProject.ProjectManager != null && trProject.ProjectManager.UserInfo != null ?
                                    trProject.ProjectManager.UserInfo.Email : null;

            var currentUser = CurrentUser;
            return new PWInternalParticipantPermissions
            {
                Users = trProject.ProjectParticipants == null ? Array.Empty<PWTrInternalPerson>() :
                         trProject.ProjectParticipants.Where(p => p.IsActive).Select(p => SyncSnapshot.Convert(linkedProjectId, projectManager, null, p, null, currentUser)).ToArray(),
                Participants = Array.Empty<PWTrParticipant>(),
                Roles = Array.Empty<PWTrRole>()
            };
        }

        /// <summary>
        /// Resolves the ProjectWise project id to its Connect project id and passes all filters to
        /// the overload that takes that id.
        /// </summary>
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(ILogContext logScope, int projectId, ProjectTransmittalListType type, ListFilterTypes filter, IEnumerable<Guid> packagesIds, Bts1.PackageStateFilterType stateFilter, string typeName)
        {
            var repositoryId = GetExistingBcProjectId(projectId);
            return GetTransmittalsDisplayInfo(logScope.CreatePWProjectScope("GetTransmittalsDisplayInfo", projectId), repositoryId, type, filter, packagesIds, stateFilter, typeName);
        }
    }
}
