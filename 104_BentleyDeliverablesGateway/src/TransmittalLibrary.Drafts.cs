/*
 * Carries out package actions against the server through m_wsgClient. It creates and saves RFI and
 * transmittal drafts through updater objects, then merges transmittal results with the ProjectWise
 * side. It deletes drafts in a single batched request, issues packages, confirms issue tasks and
 * archives packages. Spreadsheet export is two-step: ExportPackages returns a process id that
 * CheckFileGenerationStatus then polls. EB lookups run asynchronous queries with a two-minute
 * timeout and map results back to the caller's ids. Uploads resolve a registered cancellation
 * token by Guid before delegating to another overload.
 */
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using BTSTypes;
using static BTSTypes.Operations;
using WSGSharp;
using ProjectWise;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Virtual, so a derived class can return a datasource other than the active one.
        /// </summary>
        public virtual Datasource GetActiveProjectWiseDatasource()
        {
            return Datasource.CreateFromActive();
        }

        /// <summary>
        /// Bundles the version flag, the optional related folders and documents, and the last issue
        /// date into one processor that the transmittal uses during the merge. Being virtual, it
        /// can be replaced in a derived class.
        /// </summary>
        protected virtual void MergeDraftWithProjectWise(PWTransmittal tr, bool isNewVersion, Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null, DateTime? lastIssuedDate = null)
        {
            tr.MergeDraftWithProjectWise(new PWRelatedDocumentsProcessor(isNewVersion, relatedDocuments, lastIssuedDate));
        }

        #region RFI

        public PWRFI AddRFIDraft(ILogContext logScope, int projectId, PWRFI pwRFI)
        {
            // Resolves the connect project id from the numeric project id. It is used both as the
            // repository for the create and, through GetProjectId, to look up the second project
            // id the updater needs.
            var existingBCProjectId = GetExistingBcProjectId(projectId);
            var log = LogContextHelper.CreatePWProjectScope(logScope, nameof(AddRFIDraft), projectId);

            var updater = new RFIUpdater(this);
            return updater.Create(log, existingBCProjectId, GetProjectId(logScope, existingBCProjectId), pwRFI, CurrentUser);
        }

        public PWRFI SaveRFIDraft(ILogContext logScope, int projectId, PWRFI oldRFI, PWRFI newRFI)
        {
            // The update uses only the connect project id; the repository id output is not passed
            // on.
            var existingBCProjectId = GetExistingBcProjectId(projectId, out var repositoryId);
            var log = LogContextHelper.CreatePWProjectScope(logScope, nameof(SaveRFIDraft), projectId);

            var updater = new RFIUpdater(this);
            return updater.Update(log, existingBCProjectId, oldRFI, newRFI, CurrentUser);
        }
        #endregion


        #region Transmittal

        /// <summary>
        /// The forward, consolidate and newVersion flags go only to PackageUpdater.Create. The
        /// merge afterwards is always called with isNewVersion false and with no related documents
        /// or last issue date.
        /// </summary>
        public PWTransmittal AddTransmittalDraft(ILogContext logScope, int projectId, PWTransmittal pwTransmittal, bool forward = false, bool consolidate = false, bool newVersion = false)
        {
            var existingBCProjectId = GetExistingBcProjectId(projectId);

            var updater = new PackageUpdater(m_wsgClient, m_wsgClientMinimalTree, LogContextHelper.CreatePWProjectScope(logScope, nameof(AddTransmittalDraft), projectId));
            var result = updater.Create(existingBCProjectId, GetProjectId(logScope, existingBCProjectId), pwTransmittal, CurrentUser, forward, consolidate, newVersion);

            MergeDraftWithProjectWise(result, false);
            return result;
        }

        public PWTransmittal SaveTransmittalDraft(ILogContext logScope, int projectId, PWTransmittal oldTr, PWTransmittal newTr)
        {
            var existingBCProjectId = GetExistingBcProjectId(projectId);

            var updater = new PackageUpdater(m_wsgClient, m_wsgClientMinimalTree, LogContextHelper.CreatePWProjectScope(logScope, nameof(SaveTransmittalDraft), projectId));
            // Receives both the old and new transmittal so the updater can compare them. The
            // returned result, not newTr, is what gets merged and returned.
            var result = updater.Update(existingBCProjectId, oldTr, newTr, CurrentUser);

            MergeDraftWithProjectWise(result, false);
            return result;
        }

        #endregion TRANSMITTAL

        public void DeleteTransmittalDraft(ILogContext logScope, string repositoryId, Guid[] transmittalUris, Guid[] rfiUris, Guid[] correspondenceUris)
        {
            // Every delete request is built first and nothing is sent until
            // ExecuteMultipartRequest. All three arrays must be non-null, though empty arrays
            // simply add no requests. Every request uses the same repositoryId.
            logScope.Log("Client.OutgoingPackages.DeleteRequest * {0}", transmittalUris.Length);
            var messages = transmittalUris.Select(id => m_wsgClient.OutgoingPackages.DeleteRequest(repositoryId, id)).Cast<ICrudRequestMessage>().ToList();

            logScope.Log("Client.OutgoingRFIs.DeleteRequest * {0}", rfiUris.Length);
            messages.AddRange(rfiUris.Select(id => m_wsgClient.OutgoingRFIs.DeleteRequest(repositoryId, id)));

            logScope.Log("Client.OutgoingCorrespondences.DeleteRequest * {0}", correspondenceUris.Length);
            messages.AddRange(correspondenceUris.Select(id => m_wsgClient.OutgoingCorrespondences.DeleteRequest(repositoryId, id)));
            logScope.Log("Client.ExecuteMultipartRequest ({0})", repositoryId);
            // Sends all transmittal, RFI and correspondence deletions together as one multipart
            // request.
            m_wsgClient.ExecuteMultipartRequest(messages);
        }

        public void IssueTransmittal(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.BeginIssue ({0})", transmittalUri);
            // Only begins the issue process on the server and returns without waiting for it to
            // finish.
            m_wsgClient.Operations.BeginIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }

        public void ConfirmTask(ILogContext logScope, PackageId transmittalUri, Guid taskId, bool notifyIssuer = true)
        {
            logScope.Log("Client.Operations.RespondIssueTask ({0})", transmittalUri);
            // Answers the WaitingForConfirmation issue task with a positive response. notifyIssuer
            // controls whether the issuer is told.
            m_wsgClient.Operations.RespondIssueTask(transmittalUri.BentleyConnectKey, transmittalUri.Id, IssueTaskType.WaitingForConfirmation, taskId, true, notifyIssuer);
        }

        public void Archive(ILogContext logScope, string repositoryId, IEnumerable<Guid> incomingPackageIds, IEnumerable<Guid> outgoingPackageIds, bool unArchive)
        {
            logScope.Log("Client.Operations.Archive ({0})", repositoryId);
            // Applies to both incoming and outgoing ids in one call; unArchive set to true
            // reverses the operation.
            m_wsgClient.Operations.Archive(repositoryId, incomingPackageIds, outgoingPackageIds, unArchive);
        }

        public Guid ExportPackages(ILogContext logScope, IEnumerable<Guid> incomingPackages, IEnumerable<Guid> outgoingPackages,
            string incomingPackagesFilter, string outgoingPackagesFilter, int projectId)
        {
            // Resolves both the repository id and its datasource from the numeric project id; both
            // are needed to start generation.
            string repositoryId = GetExistingBcProjectId(projectId, out var datasource);
            LogContextHelper.CreatePWProjectScope(logScope, nameof(ExportPackages), projectId).Log("Client.Operations.GeneratePackagesInfoXlsStart ({0})", repositoryId);
            // Returns the process id of the spreadsheet generation, which the caller must later
            // pass to CheckFileGenerationStatus.
            return m_wsgClient.Operations.GeneratePackagesInfoXlsStart(incomingPackages, outgoingPackages, 
                incomingPackagesFilter, outgoingPackagesFilter, datasource, repositoryId);
        }

        public bool CheckFileGenerationStatus(ILogContext logScope, Guid processId, out string fileUrl, out string fileName)
        {
            logScope.Log("Client.Operations.GeneratePackagesInfoXlsEnd ({0})", processId);
            // Returns the server's completion flag and fills fileUrl and fileName through the out
            // parameters.
            return m_wsgClient.Operations.GeneratePackagesInfoXlsEnd(processId, out fileUrl, out fileName);
        }

        #region EBORG
        public IEnumerable<EBValueListEntry> GetEBPropertyValueList(ILogContext logScope, EBStorageSettings ebSettings, PWRFIAttributeRole ebAttributeType, bool fromBasket, 
            string filterString, ICollection<int> existingIds, uint maxSize, uint page)
        {
            var ebConfig = ebSettings.ToAssetWiseConfiguration();
            var client = EbClient.CreateInstance(ebConfig, logScope);

            EbObjectClassType classType;
            // Only the four EB roles map to an object class. Any other role throws
            // ArgumentException before any request is made.
            switch (ebAttributeType)
            {
                case PWRFIAttributeRole.EBDocument:
                    classType = EbObjectClassType.Document;
                    break;
                case PWRFIAttributeRole.EBProject:
                    classType = EbObjectClassType.Project;
                    break;
                case PWRFIAttributeRole.EBLocation:
                    classType = EbObjectClassType.Location;
                    break;
                case PWRFIAttributeRole.EBTag:
                    classType = EbObjectClassType.Tag;
                    break;
                default:
                    throw new ArgumentException("Unrecognized attribute type", nameof(ebAttributeType));
            }

            var ccsAssetWise = new CancellationTokenSource();
            // Sets a two-minute limit on the lookup. A cancellation caught below makes the method
            // return null, so callers must handle a null result as well as an empty sequence.
            ccsAssetWise.CancelAfter(TimeSpan.FromMinutes(2));
            logScope.Log("EbClient.{0}", fromBasket ? nameof(EbClient.GetAvailableEbObjectsFromBasketAsync) : "client.GetAvailableEbObjectsAsync");
            try
            {
                // Runs the asynchronous query on the thread pool and blocks on .Result. The final
                // Select is lazy, so entries are created only when the caller enumerates them.
                return Task.Run(() => fromBasket ?
                        client.GetAvailableEbObjectsFromBasketAsync(classType, filterString, existingIds, maxSize, page) :
                        client.GetAvailableEbObjectsAsync(classType, filterString, existingIds, maxSize, page), ccsAssetWise.Token)
                    .Result
                    .Select(o => PWRFI.CreateEBValueListEntry(ebSettings.Id, o));
            }
            catch (AggregateException ex)
            {
                // Failures surfaced by .Result arrive wrapped in an AggregateException, which is
                // converted and rethrown.
                throw PWRFI.PreprocessAssetWiseException(ex);
            }
            catch (OperationCanceledException)
            {
                return null;
            }

        }

        public IDictionary<PWRFIAttributeRole, Dictionary<string, EBValueListEntry>> RetrieveEBObjects(ILogContext logScope, IDictionary<Guid, EBStorageSettings> ebSettings, Dictionary<PWRFIAttributeRole, IList<string>> idsByType)
        {
            // For each role, the ids are grouped by EB repository and one GetEbObjectsAsync query
            // is started per repository. Results are collected under a lock, all queries are
            // awaited together with a two-minute limit, and each entry is re-keyed by the id the
            // caller supplied.
            List<Task> tasks = new List<Task>();
            Dictionary<PWRFIAttributeRole, List<EBValueListEntry>> result = new Dictionary<PWRFIAttributeRole, List<EBValueListEntry>>();
            var originalIds = new Dictionary<EbObjectPropertyValue, string>();
            foreach (var kvp in idsByType)
            {
                // originalIds is passed by ref and keeps growing across all roles. It maps each
                // grouped property value back to the caller's original id string.
                var idsByRepository = PWRFI.GroupEbObjectsByRepository(ebSettings, kvp.Value, ref originalIds);

                var originalRole = kvp.Key;
                // Each requested role gets a list before any query runs, so every role appears in
                // the result, even one whose queries return nothing.
                result[originalRole] = new List<EBValueListEntry>();

                EbObjectClassType classType;
                switch (originalRole)
                {
                    case PWRFIAttributeRole.EBDocument:
                        classType = EbObjectClassType.Document;
                        break;
                    case PWRFIAttributeRole.EBProject:
                        classType = EbObjectClassType.Project;
                        break;
                    case PWRFIAttributeRole.EBLocation:
                        classType = EbObjectClassType.Location;
                        break;
                    case PWRFIAttributeRole.EBTag:
                        classType = EbObjectClassType.Tag;
                        break;
                    default:
                        // An unknown role throws here, possibly after queries for earlier roles
                        // have already started.
                        throw new ArgumentException("Unrecognized attribute type", nameof(idsByType));
                }

                foreach (var repository in idsByRepository)
                {
                    var settings = ebSettings[repository.Key];
                    var config = settings.ToAssetWiseConfiguration();
                    var client = EbClient.CreateInstance(config, logScope);
                    logScope.Log("EbClient.GetEbObjectsAsync ({0})", classType);
                    var task = client.GetEbObjectsAsync(classType, repository.Value)
                    .ContinueWith(
                        (t) =>
                        {
                            // Continuations for different repositories can run at the same time on
                            // the thread pool. The lock, taken on the tasks list, serialises the
                            // writes to the shared result lists.
                            lock (tasks)
                            {
                                result[originalRole]
                                    .AddRange(t.Result.Select(o => PWRFI.CreateEBValueListEntry(settings.Id, o)));
                            }
                        },
                        CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion,
                        TaskScheduler.Default);
                    tasks.Add(task);
                }
            }

            var ccsAssetWise = new CancellationTokenSource();
            ccsAssetWise.CancelAfter(TimeSpan.FromMinutes(2));

            try
            {
                // Blocks until every continuation finishes. If the two-minute token fires first,
                // the OperationCanceledException is caught below and the method returns null.
                Task.WaitAll(tasks.ToArray(), ccsAssetWise.Token);
            }
            catch (AggregateException e)
            {
                throw PWRFI.PreprocessAssetWiseException(e);
            }
            catch (OperationCanceledException)
            {
                return null;
            }

            // Inner keys are the caller's original ids, recovered through ReplaceEbObjectKey. If
            // two entries within one role resolve to the same key, ToDictionary throws
            // ArgumentException.
            return result.ToDictionary(r => r.Key,
                r => r.Value.ToDictionary(
                    v => ReplaceEbObjectKey(originalIds, v.Value),
                    v => v));
        }

        private string ReplaceEbObjectKey(Dictionary<EbObjectPropertyValue, string> originalIds, string value)
        {
            // Scans the mapping for the first key whose ObjectId equals the value. When none
            // matches, the value is returned unchanged.
            var tempKey = originalIds.Keys.FirstOrDefault(k => k.ObjectId == value);
                
            if (tempKey != null)
                return originalIds[tempKey];
            return value;
        }
        #endregion EBORG

        public void UploadFiles(ILogContext logScope, PackageId transmittalUri, Dictionary<Guid, HashSet<Guid>> referencedBy, IFileProgress progress, Guid cancellationToken)
        {
            // The Guid must identify a token registered in CancellationTokens; an unknown Guid
            // throws ArgumentException. The resolved token and a transmittal-scoped log are then
            // passed to the other UploadFiles overload.
            var token = CancellationTokens.Get(cancellationToken) ?? throw new ArgumentException("task");
            UploadFiles(LogContextHelper.CreateTransmittalScope(logScope, nameof(UploadFiles), transmittalUri), transmittalUri, referencedBy, progress, token);
        }
    }
}
