/*
 * Turns draft and package actions into remote calls on the shared m_wsgClient. RFI and transmittal
 * drafts go through RFIUpdater or PackageUpdater after the numeric project id is mapped to a
 * repository id. Transmittal results are then merged with ProjectWise through a
 * PWRelatedDocumentsProcessor. Deletes are batched into one multipart request, while issue, task
 * confirmation, archiving and export each forward a single operation. EB value lists and objects
 * are fetched with a client built from each storage's settings and waited on for up to two
 * minutes, and a timeout yields null instead of a result.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using BRIRIBEX.Model.WebServicesClient;
using BTSTypes;
using Bentley.Bts.Authentication;
using Newtonsoft.Json;
using WSGSharp;
using Bentley.Bts.Utilities.AsyncBridge;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Managed.Api.Extensions.Exceptions;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using ProjectWise.Managed.Bts.Log;
using ProjectWise.Managed.Diagnostic;
using ProjectWise.Managed.Api;
using DateTime = System.DateTime;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {        
        /// <summary>
        /// Virtual so a derived class can supply a different datasource. The response-saving code
        /// calls it lazily, only when a ProjectWise attachment has to be uploaded.
        /// </summary>
        protected virtual Datasource GetActiveProjectWiseDatasource() => Datasource.CreateFromActive();
        /// <summary>
        /// Hands the transmittal to its own merge routine with a processor that carries the
        /// new-version flag, the optional related folders and documents, and the last issued date.
        /// Both draft paths below pass isNewVersion false and leave the rest null.
        /// </summary>
        protected virtual void MergeDraftWithProjectWise(PWTransmittal tr, 
            bool isNewVersion, 
            Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> relatedDocuments = null, 
            DateTime? lastIssuedDate = null)
        {
            tr.MergeDraftWithProjectWise(
                new PWRelatedDocumentsProcessor(isNewVersion, relatedDocuments, lastIssuedDate));
        }
        /// <summary>
        /// Maps the ProjectWise project id to its repository id, then resolves the project id
        /// inside that repository through GetProjectId before RFIUpdater creates the draft as
        /// CurrentUser.
        /// </summary>
        public PWRFI AddRFIDraft(ILogContext logScope, int projectId, PWRFI pwRFI)
        {
            string repositoryId = GetExistingBcProjectId(projectId);
            ILogContext id = LogContextHelper.CreatePWProjectScope(logScope, "AddRFIDraft", projectId);
            RFIUpdater rfiUpdater = new RFIUpdater(m_wsgClient);
            return rfiUpdater.Create(id, repositoryId, GetProjectId(logScope, repositoryId), pwRFI, CurrentUser);
        }

        /// <summary>
        /// Updating needs only the repository id, so the dataset guid returned alongside it is not
        /// used further. RFIUpdater receives both the previous and the edited RFI and returns the
        /// saved one.
        /// </summary>
        public PWRFI SaveRFIDraft(ILogContext logScope, int projectId, PWRFI oldRFI, PWRFI newRFI)
        {
            Guid datasetGuid;
            string repositoryId = GetExistingBcProjectId(projectId, out datasetGuid);
            ILogContext id = LogContextHelper.CreatePWProjectScope(logScope, "SaveRFIDraft", projectId);
            RFIUpdater rfiUpdater = new RFIUpdater(m_wsgClient);
            return rfiUpdater.Update(id, repositoryId, oldRFI, newRFI, CurrentUser);
        }

        /// <summary>
        /// The forward, consolidate and newVersion flags go straight to PackageUpdater.Create. The
        /// created transmittal is merged with ProjectWise before it is returned, so callers receive
        /// the merged object.
        /// </summary>
        public PWTransmittal AddTransmittalDraft(ILogContext logScope, int projectId, PWTransmittal pwTransmittal, 
            bool forward = false, bool consolidate = false, bool newVersion = false)
        {
            string repositoryId = GetExistingBcProjectId(projectId);
            PackageUpdater packageUpdater =
            new PackageUpdater(m_wsgClient, m_wsgClientMinimalTree,
                LogContextHelper.CreatePWProjectScope(logScope, "AddTransmittalDraft", projectId));
            PWTransmittal local = packageUpdater.Create(repositoryId, 
                                                GetProjectId(logScope, repositoryId), 
                                                pwTransmittal, 
                                                CurrentUser,
                                                forward,
                                                consolidate,
                                                newVersion);
            MergeDraftWithProjectWise(local, false);
            return local;
        }

        /// <summary>
        /// Follows the same flow as AddTransmittalDraft. PackageUpdater.Update receives both
        /// versions, and its result, not newTr, is the object that is merged and returned.
        /// </summary>
        public PWTransmittal SaveTransmittalDraft(ILogContext logScope, int projectId, PWTransmittal oldTr, PWTransmittal newTr)
        {
            string repositoryId = GetExistingBcProjectId(projectId);
            PackageUpdater packageUpdater =
            new PackageUpdater(m_wsgClient, m_wsgClientMinimalTree,
                LogContextHelper.CreatePWProjectScope(logScope, "SaveTransmittalDraft", projectId));
            PWTransmittal updatedNewTr = packageUpdater.Update(repositoryId, oldTr, newTr, CurrentUser);
            MergeDraftWithProjectWise(updatedNewTr, false);
            return updatedNewTr;
        }

        /// <summary>
        /// Builds one delete request per transmittal id and one per RFI id, with transmittal
        /// deletes first, and sends them all in a single multipart request. Both arrays must be
        /// non-null, because their Length is read for logging.
        /// </summary>
        public void DeleteTransmittalDraft(ILogContext logScope, string repositoryId, Guid[] transmittalUris, Guid[] rfiUris)
        {
            logScope.Log("Client.OutgoingPackages.DeleteRequest * {0}", transmittalUris.Length);
            var requests = transmittalUris.Select(id => m_wsgClient.OutgoingPackages.DeleteRequest(repositoryId, id)).Cast<ICrudRequestMessage>().ToList();
            
            logScope.Log("Client.OutgoingRFIs.DeleteRequest * {0}", rfiUris.Length);
            requests.AddRange(rfiUris.Select(id => m_wsgClient.OutgoingRFIs.DeleteRequest(repositoryId, id)));
            
            logScope.Log("Client.ExecuteMultipartRequest ({0})", repositoryId);
            m_wsgClient.ExecuteMultipartRequest(requests);
        }

        /// <summary>
        /// Passes the package's BentleyConnectKey as the repository and its Id as the package to
        /// BeginIssue.
        /// </summary>
        public void IssueTransmittal(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.BeginIssue ({0})", transmittalUri);
            m_wsgClient.Operations.BeginIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }


        /// <summary>
        /// Marks the given sub-task of the package as complete, with no comments or answer JSON
        /// attached. notifyIssuer defaults to true.
        /// </summary>
        public void ConfirmTask(ILogContext logScope, PackageId transmittalUri, Guid taskId, bool notifyIssuer = true)
        {
            logScope.Log("Client.Operations.RespondIssueTask ({0})", transmittalUri);
            m_wsgClient.Operations.RespondIssueTask(transmittalUri.BentleyConnectKey, transmittalUri.Id, IssueTaskType.SubTask,
                        taskId, isComplete: true, notifyIssuer: notifyIssuer, commentsJson: null, answerJson: null);
        }

        /// <summary>
        /// A single operation covers both the incoming and the outgoing package ids of one
        /// repository. unArchive selects whether they are archived or the archiving is reversed.
        /// </summary>
        public void Archive(ILogContext logScope, string repositoryId, IEnumerable<Guid> incomingPackageIds, 
                                IEnumerable<Guid> outgoingPackageIds, bool unArchive)
        {
            logScope.Log("Client.Operations.Archive ({0})", repositoryId);
            m_wsgClient.Operations.Archive(repositoryId, incomingPackageIds, outgoingPackageIds, unArchive);
        }

        /// <summary>
        /// Resolves the repository id together with its dataset guid, and both go to the start
        /// call. That call's Guid result is what CheckFileGenerationStatus takes as processId.
        /// </summary>
        public Guid ExportPackages(ILogContext logScope, IEnumerable<Guid> incomingPackages, IEnumerable<Guid> outgoingPackages, 
            string incomingPackagesFilter, string outgoingPackagesFilter, int projectId)
        {
            Guid guid;
            string repositoryId = GetExistingBcProjectId(projectId, out guid);
            logScope = LogContextHelper.CreatePWProjectScope(logScope, "ExportPackages", projectId);
            logScope.Log("Client.Operations.GeneratePackagesInfoXlsStart ({0})", repositoryId);
            return m_wsgClient.Operations.GeneratePackagesInfoXlsStart(incomingPackages, outgoingPackages,
                        incomingPackagesFilter, outgoingPackagesFilter, guid, repositoryId);
        }

        /// <summary>
        /// Returns whatever GeneratePackagesInfoXlsEnd returns for the process id, with fileUrl and
        /// fileName set by that call.
        /// </summary>
        public bool CheckFileGenerationStatus(ILogContext logScope, Guid processId, out string fileUrl, out string fileName)
        {
            logScope.Log("Client.Operations.GeneratePackagesInfoXlsEnd ({0})", processId);
            return m_wsgClient.Operations.GeneratePackagesInfoXlsEnd(processId, out fileUrl, out fileName);
        }

        public IEnumerable<EBValueListEntry> GetEBPropertyValueList(ILogContext logScope, 
            EBStorageSettings ebSettings,
            PWRFIAttributeRole ebAttributeType, bool fromBasket, string filterString, 
            ICollection<int> existingIds, uint maxSize, uint page)
        {

            EbObjectClassType ebClassType;
            // Maps the attribute role to an EB object class. Any role other than the four EB roles
            // throws ArgumentException before a client is created.
            switch (ebAttributeType)
            {
                case PWRFIAttributeRole.EBDocument:
                    ebClassType = EbObjectClassType.Document;
                    break;
                case PWRFIAttributeRole.EBProject:
                    ebClassType = EbObjectClassType.Project;
                    break;
                case PWRFIAttributeRole.EBLocation:
                    ebClassType = EbObjectClassType.Location;
                    break;
                case PWRFIAttributeRole.EBTag:
                    ebClassType = EbObjectClassType.Tag;
                    break;
                default:
                    throw new ArgumentException("Unrecognized attribute type", nameof(ebAttributeType));
            }


            var configuration = ebSettings.ToAssetWiseConfiguration();
            var ebClient = EbClient.CreateInstance(configuration);
            // The token cancels after two minutes and is handed to Task.Run. Catching
            // OperationCanceledException turns a cancellation into a null return, which callers
            // must handle.
            var tokenSource = new CancellationTokenSource();
            tokenSource.CancelAfter(TimeSpan.FromMinutes(2));
            logScope.Log("EbClient.{0}", fromBasket ? "GetAvailableEbObjectsFromBasketAsync" : "client.GetAvailableEbObjectsAsync");


            try
            {
                // Task.Run unwraps the async call, so tmp is the task of the object list.
                // fromBasket chooses between the basket lookup and the general lookup, both with
                // the same filter, exclusions and paging.
                var tmp = Task.Run(() =>
                    fromBasket
                        ? ebClient.GetAvailableEbObjectsFromBasketAsync(configuration, ebClassType, filterString,
                            existingIds, maxSize, page)
                        : ebClient.GetAvailableEbObjectsAsync(configuration, ebClassType, filterString, existingIds,
                            maxSize, page), tokenSource.Token);
                // Blocks until the lookup finishes. A failure arrives wrapped in
                // AggregateException and is converted by PWRFI.PreprocessAssetWiseException before
                // it is rethrown.
                var result = tmp.Result;
                // The Select is lazy, so each entry, tagged with the storage id, is built only
                // when the caller enumerates the result.
                return result.Select(o => PWRFI.CreateEBValueListEntry(ebSettings.Id, o));
            }
            catch (AggregateException ex)
            {
                throw PWRFI.PreprocessAssetWiseException(ex);
            }
            catch (OperationCanceledException)
            {
                return null;
            }
        }

        /// <summary>
        /// Groups the ids of each role by EB storage, starts one GetEbObjectsAsync per storage
        /// group and then waits for all of them together. The result maps each role to entries
        /// keyed by the caller's original id strings.
        /// </summary>
        public IDictionary<PWRFIAttributeRole, Dictionary<string, EBValueListEntry>> RetrieveEBObjects(ILogContext logScope, 
                IDictionary<Guid, EBStorageSettings> ebSettings, Dictionary<PWRFIAttributeRole, IList<string>> idsByType)
        {
            var tasks = new List<Task>();
            var result = new Dictionary<PWRFIAttributeRole, List<EBValueListEntry>>();
            var originalIds = new Dictionary<EbObjectPropertyValue, string>();

            foreach (var valuePair in idsByType)
            {
                // originalIds is passed by ref across all roles and is read at the end by
                // ReplaceEbObjectKey to map the returned ids back.
                var groupedIds = PWRFI.GroupEbObjectsByRepository(ebSettings, valuePair.Value, ref originalIds);
                var originalRole = valuePair.Key;
                // Each role's list exists before any of its fetches start, so the continuations
                // only ever append to an existing list.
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
                        throw new ArgumentException("Unrecognized attribute type", nameof(idsByType));
                }
                foreach (var group in groupedIds)
                {
                    // group.Key must be a key of ebSettings, otherwise the indexer throws
                    // KeyNotFoundException.
                    var ebStorage = ebSettings[@group.Key];
                    var configuration = ebStorage.ToAssetWiseConfiguration();
                    var ebClient = EbClient.CreateInstance(configuration);
                    logScope.Log("EbClient.GetEbObjectsAsync ({0})", classType);
                    
                    var task = ebClient.GetEbObjectsAsync(configuration, classType, group.Value)
                        .ContinueWith(t =>
                        {
                            // Continuations may run concurrently and List is not thread-safe, so
                            // appends are serialized using the tasks list as the lock object.
                            // t.Result rethrows a failed fetch, which faults this continuation.
                            lock (tasks)
                            {
                                var list = result[originalRole];
                                var foo = t.Result;
                                list.AddRange(foo.Select(o => PWRFI.CreateEBValueListEntry(ebStorage.Id, o)));
                            }
                        });
                    tasks.Add(task);
                }
            }
            // The two-minute timeout starts only after every fetch has been launched. On timeout
            // WaitAll throws OperationCanceledException and the method returns null, while faulted
            // fetches surface as AggregateException.
            var tokenSource = new CancellationTokenSource();
            tokenSource.CancelAfter(TimeSpan.FromMinutes(2));

            try
            {
                Task.WaitAll(tasks.ToArray(), tokenSource.Token);
            }
            catch (AggregateException ex)
            {
                throw PWRFI.PreprocessAssetWiseException(ex);
            }
            catch (OperationCanceledException)
            {
                return null;
            }
            
            // Each role's list becomes a dictionary keyed by the original id. Two entries with the
            // same resulting key under one role make ToDictionary throw ArgumentException.
            return result.ToDictionary(r => r.Key, r =>
                r.Value.ToDictionary(v => ReplaceEbObjectKey(originalIds, v.Value), v => v));
        }

        /// <summary>
        /// Tries the value under each distinct repository id found in originalIds and returns the
        /// first original id that matches. For example, with repositories R1 and R2, value 7 is
        /// looked up as (R1, 7) and then (R2, 7). An unmatched value is returned unchanged. The
        /// match depends on how EbObjectPropertyValue compares as a dictionary key.
        /// </summary>
        private string ReplaceEbObjectKey(Dictionary<EbObjectPropertyValue, string> originalIds, string value)
        {
            foreach (var repositoryId in originalIds.Keys.Select(k => k.RepositoryId).Distinct())
            {
                var tmpId = new EbObjectPropertyValue()
                {
                    RepositoryId = repositoryId,
                    ObjectId = value
                };
                if (originalIds.ContainsKey(tmpId))
                {
                    return originalIds[tmpId];
                }
            }
            return value;
        }
        /// <summary>
        /// Looks up the CancellationToken registered under the given Guid, and an unknown Guid
        /// throws ArgumentException. Otherwise the overload runs with a transmittal-scoped log
        /// context and the resolved token.
        /// </summary>
        public void UploadFiles(ILogContext logScope, PackageId transmittalUri, Dictionary<Guid, HashSet<Guid>> referencedBy, Guid cancellationToken)
        {
            var token = CancellationTokens.Get(cancellationToken);
            if (token == null)
            {
                throw new ArgumentException("task"); 
            }
            UploadFiles(LogContextHelper.CreateTransmittalScope(logScope, "UploadFiles", transmittalUri), 
                transmittalUri, referencedBy, token.Value);
        }
    }
}
