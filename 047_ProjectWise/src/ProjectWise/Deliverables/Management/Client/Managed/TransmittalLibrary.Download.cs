using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BTSTypes = Bentley.Bts.Types;
using ProjectWise.Managed;
using System.Threading;
using BRIRIBEX.Model.Enum;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
    using ProjectWise.Deliverables.Management.Client.Managed.Exceptions;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using System.Diagnostics;


    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Prepares a package to be imported, downloading all files and dependencies to a local folder.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="transmittalUri">The package URI (includes project connect key).</param>
        /// <param name="importFolderPath">The folder to import the package to.</param>
        /// <param name="targetLocationId">The WF state UI to import the files to</param>
        /// <param name="isIncoming">if the state represented by targetLocationId is an incoming state for the specific workflow</param>
        /// <returns></returns>
        public bool PrepareToImportPackage(ILogContext logScope, PackageId transmittalUri, string importFolderPath, Guid targetLocationId, bool isIncoming)
        {
            logScope.Log("Client.Operations.ImportPackageContents ({0})", transmittalUri);
            var files = m_wsgClient.Operations.ImportPackageContents(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, FileSourceType.ProjectWiseExternal, targetLocationId.ToString());
            return null != files;
        }


        
        /// <summary>
        /// Prepares a package to take its responses, downloading all files to a local folder.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="transmittalUri">The package URI (includes project connect key).</param>
        /// <param name="importFolderPath">The folder to import the package to.</param>
        /// <param name="targetLocationId">The WF state UI to import the files to</param>
        /// <param name="isIncoming">if the state represented by targetLocationId is an incoming state for the specific workflow</param>
        /// <returns></returns>
        public bool PrepareToImportResponses(ILogContext logScope, PackageId transmittalUri, string importFolderPath, Guid targetLocationId, bool isIncoming)
        {
            logScope.Log("Client.Operations.ImportPackageResponses ({0})", transmittalUri);
            var files = m_wsgClient.Operations.ImportPackageResponses(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, FileSourceType.ProjectWiseExternal, targetLocationId.ToString());
            return null != files;
        }


        /// <summary>
        /// Downloads the package file from transmittal to target path.
        /// </summary>
        /// <param name="logScope">An object supporting providing a hierarchical logging context.</param>
        /// <param name="url">The package file from transmittal.</param>
        /// <param name="name">Target path to save the file to.</param>
        /// <returns>The path where the file was downloaded to.</returns>
        public string DownloadPackageFile(ILogContext logScope, string url, string name)
        {
            return DownloadFile(logScope, new DownloadFileUri(url), name, default(Action<DownloadFileUri, long, long>), false);
        }

        /// <summary>
        /// Downloads the package file from transmittal to target path.
        /// </summary>
        /// <param name="logScope">An object supporting providing a hierarchical logging context.</param>
        /// <param name="url">The package file from transmittal.</param>
        /// <param name="name">Target path to save the file to.</param>
        /// <returns>The path where the file was downloaded to.</returns>
        public string DownloadPackageFile(ILogContext logScope, DownloadFileUri url, string name)
        {
            return DownloadFile(logScope, url, name, default(Action<DownloadFileUri, long, long>), true);
        }



        /// <summary>
        /// Downloads the package files from transmittal to target paths.
        /// </summary>
        /// <param name="logScope">An object supporting providing a hierarchical logging context.</param>
        /// <param name="listOfFiles">The package files from transmittal with the target paths to save them to.</param>
        /// <param name="cancellationToken">The identifier of the registered cancellation token.</param>
        /// <param name="progressCallback">The download progress callback.</param>
        /// <returns>The dictionary where the Key=DownloadFileUri and Value=path where the file was downloaded to.</returns>
        public Dictionary<DownloadFileUri, string> DownloadPackageFiles(ILogContext logScope, List<Tuple<DownloadFileUri, string>> listOfFiles, Guid cancellationToken, Action<DownloadFileUri, long, long> progressCallback)
        {
            var ct = Helpers.CancellationTokens.Get(cancellationToken);
            if (!ct.HasValue)
            {
                throw new ArgumentException("task");
            }

            var token = ct.Value;
            var downloadedItemsPath = new Dictionary<DownloadFileUri, string>();
            try
            {
                Parallel.ForEach(listOfFiles, new ParallelOptions()
                {
                    MaxDegreeOfParallelism = 10,
                    CancellationToken = token,
                }, file =>
                {

                    lock (downloadedItemsPath)
                    {
                        if (downloadedItemsPath.ContainsKey(file.Item1))
                            return;
                    }
                    var path = DownloadFile(logScope, file.Item1, file.Item2, progressCallback, defaultToCrud: true, token: token);
                    lock (downloadedItemsPath)
                    {
                        if (!downloadedItemsPath.ContainsKey(file.Item1))
                            downloadedItemsPath.Add(file.Item1, path);
                    }
                });
            }
            catch (AggregateException ae)
            {
                ae.Handle((e) => e.InnerException is TaskCanceledException);
            }
            catch (OperationCanceledException)
            { }
            return downloadedItemsPath;
        }




        /// <summary>
        /// Saves the bindings between files and their ProjectWise documents.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="fileBindings">The file bindings to create or update.</param>
        /// <returns></returns>
        public Dictionary<Guid, Guid> SetFileBindings(ILogContext logScope, List<FileBindingInfo> fileBindings)
        {

            var saveFileBindingsRequest = new BTSTypes.Operations.SaveFileBindingsRequest();
            var filesToUpdate = new Dictionary<Guid, Guid>();
            string repositoryId = null;

            foreach (var fileBinding in fileBindings)
            {
                if (repositoryId == null)
                    repositoryId = fileBinding.RepositoryId;
                else if (repositoryId != fileBinding.RepositoryId)
                    throw new Exception("file binding from different project");

                if (fileBinding.BindId == Guid.Empty)
                {
                    saveFileBindingsRequest.AddCreateRequest(
                        fileBinding.FileId,
                        fileBinding.ProjectWiseId.ToString(),
                        FileSourceType.ProjectWiseExternal,
                        false, fileBinding.VersionNo);
                }
                else
                {
                    saveFileBindingsRequest.AddUpdateRequest(
                        fileBinding.BindId,
                        fileBinding.ProjectWiseId.ToString(),
                        fileBinding.VersionNo);

                    filesToUpdate.Add(fileBinding.FileId, fileBinding.BindId);
                }
            }

            logScope.Log("Client.Operations.SaveFileBindings ({0})", repositoryId);
            var saveFileBindingsResponse = m_wsgClient.Operations.SaveFileBindings(repositoryId, saveFileBindingsRequest);
            foreach (var createResponse in saveFileBindingsResponse.CreateResponses)
            {
                filesToUpdate.Add(createResponse.Request.FileId, createResponse.Id);
            }

            return filesToUpdate;
            
        }

        private string DownloadFile(ILogContext logScope, DownloadFileUri fileUrl, string name, Action<DownloadFileUri, long, long> progressCallback, bool defaultToCrud, CancellationToken? token = null)
        {
            return Task.Run(
                () => DownloadFileAsync(logScope, fileUrl, name, progressCallback, defaultToCrud, token)).Result;
        }
        private async Task<string> DownloadFileAsync(ILogContext logScope, DownloadFileUri fileUrl, string name, Action<DownloadFileUri, long, long> progressCallback, bool defaultToCrud, CancellationToken? token = null)
        {
            logScope.Log("Client.Operations.GetFileDownloadUrl ({0})", fileUrl);
            var downloadUri = await m_wsgClient.Operations.GetFileDownloadUrlAsyncWithTimeout(logScope, fileUrl.Uri, token ?? CancellationToken.None);
            downloadUri = defaultToCrud ? downloadUri.CorrectUrlForCrud(new Uri(fileUrl.Uri)).AbsoluteUri : downloadUri;
            _ = Task.Run(() => FileDownloadHttpManager.DownloadFileAsync(logScope, fileUrl, name, downloadUri, progressCallback, token));
            return await FileDownloadHttpManager.FirstTask;
        }



        /// <summary>
        /// Checks the progress of an issuing task.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="transmittalUri">The transmittal URI.</param>
        /// <returns></returns>
        public ICollection<BTSTypes.Operations.TaskInformation> CheckIssuingStatus(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.CheckIssuingStatus ({0})", transmittalUri);
            var tasksInfo = m_wsgClient.Operations.CheckIssuingStatus(transmittalUri.BentleyConnectKey, transmittalUri.Id);
            return tasksInfo;
        }

        /// <summary>
        /// Send a draft for review.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="transmittalUri">The transmittal uri.</param>
        /// <param name="participantIdGuid">The participant to send the draft for their review.</param>
        public void SendDraftForReview(ILogContext logScope, PackageId transmittalUri, Guid participantIdGuid, string comment)
        {
            logScope.Log("Client.Operations.SendForReview ({0}, {1})", transmittalUri, participantIdGuid);
            m_wsgClient.Operations.SendForReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, participantIdGuid, comment);
        }



        /// <summary>
        /// Reject a reviewed draft.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="transmittalUri">The transmittal uri.</param>
        /// <param name="comment">The comment.</param>
        public void RejectReviewedDraft(ILogContext logScope, PackageId transmittalUri, string comment)
        {
            logScope.Log("Client.Operations.RejectReview ({0})", transmittalUri);
            m_wsgClient.Operations.RejectReview(transmittalUri.BentleyConnectKey, transmittalUri.Id, comment);
        }

        private async Task<BTSTypes.Operations.GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(ILogContext logScope, string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int revision, string altExtId, CancellationToken ct)
        {
            logScope.Log("Client.Operations.GetOrganizationWideRelatedItemsInfo ({0})", (altExtId == null) ? externalId : $"{externalId}, {altExtId}");
            var timeout = TimeSpan.FromMinutes(1.5);
            var getRevisionsTask = Task.Run(() => m_wsgClient.Operations.GetOrganizationWideRelatedItemsInfo(logScope.BentleyConnectProject, externalId, type, revision, altExtId));
            _ = Task.Run(async () =>
            {
                await Task.Delay(timeout);
                if (!getRevisionsTask.IsCompleted)
                {
                    Trace.TraceInformation("await Task.Delay(timeout) completed");
                    getRevisionsTask.Dispose();
                }
            });
            return await getRevisionsTask;
        }

        /// <summary>
        /// Gets the display transmittal document information.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="documentId">The document identifier.</param>
        /// <param name="revision">The revision; use 0 for latest.</param>
        /// <param name="altDocId">The alternative document identifier, used inlegacy projects when original package is from a different project and its files are linked.</param>
        /// <returns></returns>
        public PWDocumentDisplayInfo GetTransmittalDocumentDisplayInfo(ILogContext logScope, Guid documentId, int revision, Guid altDocId)
        {
            var wsgRepoId = GetActiveProjectWiseDatasource();

            var pwDocumentDisplayInfo = new PWDocumentDisplayInfo();
            var ts = new CancellationTokenSource();
            var ct = ts.Token;

            ts.CancelAfter(TimeSpan.FromMinutes(2));
            var operationsTask = Task.Run(() => GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(logScope, documentId.ToString(), FileSourceType.ProjectWiseExternal, revision, (altDocId != Guid.Empty) ? altDocId.ToString() : null, ct), ct);
            try
            {
                operationsTask.Wait(ct);
            }
            catch (OperationCanceledException)
            {
                pwDocumentDisplayInfo.WasCanceled = true;
                return pwDocumentDisplayInfo;
            }

            var relatedItemsInfoResponse = operationsTask.Result;
            var transmittalInfos = relatedItemsInfoResponse.Transmittals;
            var transmittals = new List<PWTransmittalDashboardInfo>();
            var projectIds = new Dictionary<string, int>();
            foreach (var transmittalInfo in transmittalInfos)
            {
                var projectId = GetIdByUri(logScope, wsgRepoId, transmittalInfo.PrUri, projectIds);
                if (projectId == -1)
                    continue;

                if (transmittalInfo.IsAttachment)
                    continue;

                var updateStatus = (TransmittalStatuses)(transmittalInfo.IsSubmittal
                    ? TransmittalStatuses.Submittal : transmittalInfo.IssueDate == null
                        ? TransmittalStatuses.Draft : TransmittalStatuses.Issued);
                var transmittal = new PWTransmittalDashboardInfo(updateStatus, transmittalInfo.IsRFI)
                {
                    PwPrId = projectId,

                    BentleyConnectKey = transmittalInfo.PrUri,
                    Id = transmittalInfo.Id,
                    Code = transmittalInfo.Code,
                    Name = transmittalInfo.Name,
                    IssueDate = transmittalInfo.IssueDate,
                    PurposeName = transmittalInfo.PurposeName,
                    PackageDirection =
                        updateStatus == TransmittalStatuses.Submittal
                            ? PackageDirection.Submittal
                            : updateStatus == TransmittalStatuses.Draft
                                ? PackageDirection.Draft
                                : PackageDirection.Transmittal
                };
                transmittals.Add(transmittal);
            }

            pwDocumentDisplayInfo.Transmittals = transmittals.ToArray();

            var responseInfos = relatedItemsInfoResponse.Responses ?? new BTSTypes.Operations.ResponseInfo[0];
            var pwResponses = new List<PWDocResponse>();
            foreach (var responseInfo in responseInfos)
            {
                var pwDocResponse = new PWDocResponse
                {
                    EbTransmittalId = responseInfo.TrId,
                    PackageItemId = responseInfo.ItemId,
                    EbPersonUri = responseInfo.Recipient,
                    Comment = responseInfo.Comment,
                    ResponseDate = responseInfo.ReceiveDate,
                    PersonEmail = responseInfo.Recipient,
                    ResponseId = responseInfo.Id,
                    Response = new TransmittalResponse
                    {
                        Name = responseInfo.Name,
                        Type = responseInfo.Type != null
                            ? responseInfo.Type.Value.ToPWResponseType()
                            : responseInfo.Reaction != null
                                ? responseInfo.Reaction.Value == PackageQuestionAnswerReactionType.LiteYes
                                    ? PWResponseType.Yes
                                    : PWResponseType.Attachment
                                : PWResponseType.NotFollowingTransmittalStandards
                    },
                    Attachments = responseInfo.Attachments?.Select(f => new PWResponseAttachment
                    {
                        FileName = f.Name,
                        PWAttachmentGuid = f.ExternalId.GetPWDocId()
                    }).ToArray()
                };
                pwResponses.Add(pwDocResponse);
            }

            pwDocumentDisplayInfo.Responses = pwResponses.ToArray(); ;
            return pwDocumentDisplayInfo;
        }








        /// <summary>
        /// Gets the transmittals project participants permissions.
        /// </summary>
        /// <param name="logScope">The log scope.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <returns></returns>
        public PWInternalParticipantPermissions GetTransmittalsProjectParticipantsPermissions(ILogContext logScope, int projectId)
        {
            var repositoryId = GetExistingBcProjectId(projectId);
            return GetTransmittalsProjectParticipantsPermissions(
                logScope.CreatePWProjectScope("GetTransmittalsProjectParticipantsPermissions", projectId), repositoryId);
        }

        /// <summary>
        /// Gets the transmittals project participants permissions.
        /// </summary>
        /// <param name="logScope">The log scope.</param>
        /// <param name="repositoryId">The repository identifier.</param>
        /// <returns></returns>
        public PWInternalParticipantPermissions GetTransmittalsProjectParticipantsPermissions(ILogContext logScope, string repositoryId)
        {
            BTSTypes.Project project = null;

            logScope.Log("Client.Projects.GetAll ({0})", repositoryId);
            project =
                m_wsgClient.Projects.GetAll(repositoryId, x => new
                {
                    ProjectManager = x.ProjectManager.UserInfo.Email,
                    Participants = x.ProjectParticipants.Select(pp => new { pp, pp.UserInfo }),
                }, x => x.Uri == repositoryId).SingleOrDefault();

            if (null == project)
                return null;


            var projectManager = (null == project.ProjectManager || null == project.ProjectManager.UserInfo) ? null : project.ProjectManager.UserInfo.Email;
            var rv = new PWInternalParticipantPermissions()
            {
                Users = (null == project.ProjectParticipants) ?
                    new PWTrInternalPerson[0] :
                    project.ProjectParticipants.
                        Where(p => p.IsActive).
                        Select(
                            p => new PWTrInternalPerson()
                            {
                                Email = p.UserInfo.Email,
                                FullName = p.UserInfo.FullName,
                                IsProjectManager = (p.UserInfo.Email == projectManager),
                                Role = p.Role,
                            }).ToArray(),
                Participants = new PWTrParticipant[0],
                Roles = new PWTrRole[0],
            };

            return rv;
        }






        /// <summary>
        /// Gets the portfoliotransmittalss display information.
        /// </summary>
        /// <param name="logScope">The log context.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="type">The type.</param>
        /// <param name="filter">The filter.</param>
        /// <param name="packagesIds">The package ids to filter by.</param>
        /// <param name="stateFilter">The package state filter.</param>
        /// <returns></returns>
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(ILogContext logScope, int projectId, ProjectTransmittalListType type, ListFilterType filter, IEnumerable<Guid> packagesIds, PackageStateFilterType stateFilter)
        {
            var repositoryId = GetExistingBcProjectId(projectId);
            return GetTransmittalsDisplayInfo(
                logScope.CreatePWProjectScope("GetTransmittalsDisplayInfo", projectId), repositoryId,
                type, filter, packagesIds, stateFilter);
        }





    }
}
