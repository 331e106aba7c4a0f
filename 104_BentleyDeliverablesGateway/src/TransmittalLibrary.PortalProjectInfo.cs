/*
 * Maps ProjectWise projects to their BentleyConnectKey values and uses those keys to call the
 * gateway client for project settings, drafts, audit trails, forwarded responses and earlier
 * versions of a package. The mapping lives in dms_projprop rows with class BC_PROJECT_CLASS_GUID
 * and property id 4, read with raw SQL against the active datasource and resolved in both
 * directions. Methods that take a local project id first resolve the key and GUID, then reach the
 * remote project through m_wsgClient, logging each remote call on the given ILogContext before
 * making it. Project info is built in a fixed order: fetch settings or draft project, fall back to
 * GetProjectByBcKey, split participants, normalise the code, load a snapshot, then translate
 * through ProjectInfoTranslator.
 */
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Helpers;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Login;
using BTSTypes;
using BTSTypes.Operation.GetOutgoingPackage;
using static BTSTypes.Operations;
using BTSTypes.PWAttributeTypes;
using Eb.Client;
using Microsoft.Extensions.Logging;
using ProjectWise;
using ProjectWise.SqlQuery;
using SupplyChain.Authentication;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Web;
using WSGSharp;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Microsoft.Extensions.Logging.Abstractions;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Passes the forwarded transmittal GUIDs to the remote CopyForwardedResponses operation,
        /// addressed by the key and id taken from submittalUri.
        /// </summary>
        public CopyForwardedResponsesResponse CopyForwardedTrResponses(ILogContext logScope, ICollection<Guid> forwardedTrGuids, PackageId submittalUri)
        {
            logScope.Log("Client.OutgoingRFIs.CopyForwardedResponses ({0})", submittalUri);
            return m_wsgClient.Operations.CopyForwardedResponses(submittalUri.BentleyConnectKey, submittalUri.Id, forwardedTrGuids);
        }

        /// <summary>
        /// Returns only projects from the filter whose linked key belongs to an enabled project
        /// owned on the remote side. A null filter throws and an empty filter returns an empty
        /// array without touching the datasource or the client.
        /// </summary>
        public ICollection<Guid> GetEnabledProjects(ILogContext logScope, Guid[] pwProjectsFilter)
        {
            if (pwProjectsFilter == null)
            {
                throw new ArgumentException("pwProjectsFilter is null");
            }

            if (pwProjectsFilter.Length == 0)
            {
                return Array.Empty<Guid>();
            }

            Datasource ds = GetActiveProjectWiseDatasource();
            // Projects without a key row add nothing here, so an empty result means none of the
            // filtered projects are linked and the remote call is skipped.
            var bcKeys = GetBCProjectsIds(ds, pwProjectsFilter);
            if (bcKeys.Count <= 0)
            {
                return Array.Empty<Guid>();
            }

            logScope.Log("Client.Operations.GetAllOwnedProjects");
            // Membership is tested against the key list from SQL, so a remote project is kept only
            // if it is enabled and was linked to one of the requested projects.
            var projectBcKeys = m_wsgClient.Operations.GetAllOwnedProjects()
                .Where(x => x.IsEnabled && bcKeys.Contains(x.BentleyConnectKey))
                .Select(x => x.BentleyConnectKey)
                .ToList();
            // Translates the surviving keys back into ProjectWise GUIDs, so the caller receives
            // the same kind of ids it passed in.
            return GetPwGuids(ds, projectBcKeys);
        }

        /// <summary>
        /// Works against the datasource active at call time, turning the local numeric id into a
        /// ProjectId before reading the key; returns null when the project has no key row.
        /// </summary>
        public static string GetPortalProjectBcKey(int projectId)
        {
            var ds = Datasource.CreateFromActive();
            ProjectId pw_prId = ds.Projects.MakeFromLocalId(projectId);

            return GetBCProjectId(ds, pw_prId);
        }

        /// <summary>
        /// Format slot {0} holds the class GUID and {1} the project's persistent id, so the
        /// argument order in string.Format matters.
        /// </summary>
        private static string GetBCProjectId(Datasource ds, ProjectId pwProjectId)
        {
            var rows = ds.SQL.Select(
                    string.Format(
                        @"select o_stringval
                                                    from dms_projprop
                                                    where o_projguid = '{1}' and o_classguid = '{0}' and o_propid = 4",
                        BC_PROJECT_CLASS_GUID, pwProjectId.PersistentId),(IEnumerable<ProjectWise.SQL.Binding>)null);
            // A project must carry at most one key row; more than one throws, and none gives null
            // so callers can choose whether a missing link is an error.
            if (rows.Length > 1)
            {
                throw new Exception(Resources.TransmittalLibrary_GetBCProjectId_Multiple_records_were_found);
            }

            return rows.Length == 0 ? null : rows[0].Values[0].Data;
        }

        /// <summary>
        /// Queries in batches of at most 100 ids to keep each IN list bounded. For 250 ids the loop
        /// runs at i = 0, 100 and 200, taking 100, 100 and 50 ids.
        /// </summary>
        private ICollection<string> GetBCProjectsIds(Datasource ds, ICollection<Guid> pwProjectIds)
        {
            List<string> bcIds = new List<string>();
            int pwProjectIdsCount = pwProjectIds.Count;
            if (pwProjectIdsCount == 0)
            {
                return bcIds;
            }

            for (int i = 0; i < pwProjectIdsCount; i += 100)
            {
                // Each GUID is wrapped in single quotes, for example 'a1…' , to form the IN list;
                // GUID text cannot contain quotes.
                var sqlIds = String.Join(",", pwProjectIds.Skip(i).Take(100).Select(x => "'" + x + "'"));
                var rows = ds.SQL.Select(
                        string.Format(
                            @"select o_stringval
                                                            from dms_projprop
                                                            where o_projguid in ({1}) and o_classguid = '{0}' and o_propid = 4",
                            BC_PROJECT_CLASS_GUID, sqlIds), (IEnumerable<ProjectWise.SQL.Binding>)null);
                // Rows are appended in the order the database returns them, so the result is not
                // aligned with the input ids and may hold fewer entries.
                bcIds.AddRange(rows.Select(row => row.Values[0].Data));
            }
            
            return bcIds;
        }

        /// <summary>
        /// Same lookup as GetBCProjectId but a missing link is treated as project-not-found and
        /// throws.
        /// </summary>
        private string GetExistingBcProjectId(Datasource ds, ProjectId pwProjectId)
        {
            string bcProjectId = GetBCProjectId(ds, pwProjectId);
            if (bcProjectId == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            return bcProjectId;
        }

        /// <summary>
        /// Reverse lookup from a key to a local project number. Exactly one linked project returns
        /// its number, none returns -1, and several are resolved to a primary one through
        /// FindPrimaryProjectId using the cache.
        /// </summary>
        private int GetIdByUri(Datasource ds, string repositoryId, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            var rows = ds.SQL.Select(
                    string.Format(
                        @"select p.o_projectno, p.o_projguid
                                                    from dms_proj p
                                                    inner join dms_projprop pp on pp.o_projguid = p.o_projguid
                                                    where pp.o_stringval = '{1}' and pp.o_classguid = '{0}' and pp.o_propid = 4",
                        BC_PROJECT_CLASS_GUID, repositoryId?.Replace("'", "''")), (IEnumerable<ProjectWise.SQL.Binding>)null);
            if (rows.Length != 1)
            {
                if (rows.Length > 1)
                {
                    // Builds a map from each row's project GUID (column 1) to its project number
                    // (column 0) so the primary project can be picked by GUID.
                    return FindPrimaryProjectId(repositoryId, rows.Select(r => r.Values).ToDictionary(v => new Guid(v[1].Data.ToString()), v => int.Parse(v[0].Data)), cacheGuidToPrimaryId);
                }

                return -1;
            }

            return int.Parse(rows[0].Values[0].Data);
        }

        /// <summary>
        /// Picks one project number when a key is linked to several local projects, caching the
        /// answer per key so later calls skip the remote attribute lookup.
        /// </summary>
        private int FindPrimaryProjectId(string bcProjectId, IDictionary<Guid, int> associatedProjects, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            if (cacheGuidToPrimaryId.ContainsKey(bcProjectId))
            {
                return cacheGuidToPrimaryId[bcProjectId];
            }

            Guid primaryGuid = FindPrimaryProjectId(bcProjectId);
            // An empty GUID means the remote side names no primary project; -1 is returned and
            // nothing is cached, so the next call asks again.
            if (Guid.Empty == primaryGuid)
            {
                return -1;
            }
            // If the named primary is not among the local candidates, the first entry of the map
            // is used instead.
            if (! associatedProjects.ContainsKey(primaryGuid))
            {
                primaryGuid = associatedProjects.First().Key;
            }

            // Caches the chosen number under the key so repeated lookups in the same operation
            // return the same project.
            cacheGuidToPrimaryId[bcProjectId] = associatedProjects[primaryGuid];
            return cacheGuidToPrimaryId[bcProjectId];
        }

        /// <summary>
        /// Reads the remote attributes for the key and returns the GUID stored under
        /// PWAttributeNames.PWProjectId. Null attributes or a missing attribute give Guid.Empty; a
        /// value that is present but not a GUID is logged and throws FormatException.
        /// </summary>
        private Guid FindPrimaryProjectId(string bcProjectId)
        {
            using (m_logger.BeginScope("FindPrimaryProjectId"))
            {
                m_logger.LogTrace("({ConnectProjectId})", bcProjectId);

                ICollection<PWAttribute> attributes = GetPWProjectAttributes(bcProjectId);
                Guid ret = Guid.Empty;
                if (attributes != null)
                {
                    if (attributes.Any(x => x.Name == PWAttributeNames.PWProjectId))
                    {
                        string wpid = attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectId].Value;

                        if (!Guid.TryParse(wpid, out ret))
                        {
                            m_logger.LogError("GetPWProjectAttributes retrieved ({WorkAreaId}) successfully but was not able to parse it to Guid", wpid);
                            throw new FormatException(Resources.Failed_To_Parse_Guid);
                        }
                    }
                }
                return ret;
            }
        }

        /// <summary>
        /// Builds a portal link that carries client name, version, project id and whether Insights
        /// is enabled for it.
        /// </summary>
        public Uri GetProjectInsightsRedirectUrl(string projectId)
        {
            string bearerToken = OidcLogin.Instance.SavedToken?.AccessToken;
            // Without a saved access token the checker is not called and the flag is sent as
            // False.
            bool isInsightsEnabled = bearerToken != null ? InsightsStateChecker.Instance.InsightsEnabled(projectId, bearerToken) : false;
            var redirectUriBuilder = new UriBuilder(UrlProvider.PortalUri);
            redirectUriBuilder.Path += "PwePlugin/RedirectToInsights";

            // Parsing the existing query first keeps any parameters already on the portal URI; the
            // collection's ToString url-encodes the values when written back.
            var queryString = HttpUtility.ParseQueryString(redirectUriBuilder.Query);
            queryString["clientName"] = s_productInfo.Name;
            queryString["clientVersion"] = s_productInfo.Version;
            queryString["isInsightsEnabled"] = isInsightsEnabled.ToString();
            queryString["projectId"] = projectId;
            redirectUriBuilder.Query = queryString.ToString();

            return redirectUriBuilder.Uri;
        }

        public PWProjectInfo GetPortalProjectInfo(ILogContext logScope, int projectId, out Guid projectGuid, bool getEbConfiguration)
        {
            return GetPortalProjectInfo(logScope, projectId, out projectGuid, getEbConfiguration, false);
        }

        /// <summary>
        /// The isForDraft flag picks the draft project source and skips the sync snapshot further
        /// down.
        /// </summary>
        private PWProjectInfo GetPortalProjectInfo(ILogContext logScope, int projectId, out Guid projectGuid, bool getEbConfiguration, bool isForDraft)
        {
            var bentleyConnectKey = GetExistingBcProjectId(projectId, out projectGuid);
            return GetPortalProjectInfo(logScope.CreatePWProjectScope("GetProjectDataStorageSettings", projectId), bentleyConnectKey, projectGuid, projectId, getEbConfiguration, isForDraft);
        }

        /// <summary>
        /// Returns translated project info for the key. A project found through settings or drafts
        /// gets full processing; otherwise only the basic project record and manager email are
        /// available and snapshot and removed participants stay null.
        /// </summary>
        private PWProjectInfo GetPortalProjectInfo(ILogContext logScope, string bentleyConnectKey, Guid projectGuid, int projectId, bool getEbConfiguration, bool isForDraft)
        {
            Project wsgProject = isForDraft ? GetTransmittalProjectForDrafts(logScope, bentleyConnectKey) : GetTransmittalProjectSettings(logScope, bentleyConnectKey);
            SyncSnapshot snapshot = null;
            ProjectParticipant[] removedParticipants = null;
            if (wsgProject == null)
            {
                logScope.Log("Client.Operations.GetProjectByBcKey ({0})", bentleyConnectKey);
                // new Guid throws FormatException if the stored key is not GUID text.
                var getProjectResult = m_wsgClient.Operations.GetProjectByBcKey(new Guid(bentleyConnectKey));
                if (getProjectResult == null)
                {
                    throw new Exception(Resources.ErrorProjectNotFound);
                }

                // A result without a project still yields an empty Project, so only the manager
                // email is known in that case.
                wsgProject = getProjectResult.Project ?? new Project();
                wsgProject.ProjectManager = new ProjectParticipant { UserInfo = new UserInfo { Email = getProjectResult.ManagerEmail } };
            }
            else
            {
                // Inactive participants are kept apart and handed to the translator, while the
                // project itself keeps only active ones.
                removedParticipants = wsgProject.ProjectParticipants.Where(x => !x.IsActive).ToArray();
                wsgProject.ProjectParticipants = wsgProject.ProjectParticipants.Where(x => x.IsActive).ToArray(); // filter out deleted participants

                CheckProjectCode(logScope, bentleyConnectKey, projectId, wsgProject.Id, wsgProject.Code);

                if (!isForDraft)
                {
                    // The snapshot is tied to the GUID held in the project's PW_PROJ_ID attribute.
                    snapshot = SyncSnapshot.Load(logScope, m_wsgClient, bentleyConnectKey, wsgProject.Id, PWPackageBase.GetGuidProjectAttribute(wsgProject.Attributes, "PW_PROJ_ID"));
                }
            }

            return ReadProjectInfo(logScope, wsgProject, CurrentUser, projectGuid, snapshot, getEbConfiguration, removedParticipants);
        }

        /// <summary>
        /// Reads the storage setting from the project's attributes. A project with no attributes
        /// throws, while a missing storage attribute passes null to PWDataStorage.GetObject.
        /// </summary>
        public BTSTypes.PWDataStorage GetProjectDataStorageSettings(ILogContext logScope, int projectId)
        {
            logScope.CreatePWProjectScope("GetProjectDataStorageSettings", projectId).Log("GetPWProjectAttributes ({0})", projectId);
            ICollection<PWAttribute> attributes = GetPWProjectAttributes(projectId);
            if (attributes == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            var projectStorageString = attributes.Any(x => x.Name == PWAttributeNames.PWProjectStorage) 
                ? attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectStorage].Value
                : null;

            return BTSTypes.PWDataStorage.GetObject(projectStorageString);
        }

        private PWProjectInfo ReadProjectInfo(ILogContext logScope, Project wsgProject, string currentUser, Guid projectGuid, SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null)
        {
            return ProjectInfoTranslator.ReadProjectInfo(m_wsgClient, logScope, wsgProject, UrlProvider.PortalUri, currentUser, projectGuid, snapshot, getEbConfiguration, removedParticipants);
        }

        /// <summary>
        /// If the remote project code is GUID text, replaces it with the local id padded to nine
        /// digits, for example 42 becomes "000000042". Any other code is left alone.
        /// </summary>
        private void CheckProjectCode(ILogContext logScope, string repositoryId, int projectId, Guid wsgPrGuid, string wsgPrCode)
        {
            string prCode;
            Guid prCodeGuid;
            if (!Guid.TryParse(wsgPrCode, out prCodeGuid))
            {
                return;
            }

            prCode = projectId.ToString("000000000");

            logScope.Log("Client.Projects.Update ({0}, {1}, {2})", repositoryId, wsgPrGuid, prCode);
            // The selector limits the update to the Code field, so the otherwise empty Project
            // sent here does not overwrite other fields.
            m_wsgClient.Projects.Update(repositoryId, wsgPrGuid, new Project { Code = prCode }, x => x.Code);
        }

        /// <summary>
        /// Returns the id of the project purpose whose name matches exactly once; no match, several
        /// matches, a null purpose name or null purposes give Guid.Empty.
        /// </summary>
        private static Guid LoadOutgoingTransmittalPurposeId(ProjectPurpose[] projectPurposes, TransmittalPurpose purpose)
        {
            if (purpose.Name != null && projectPurposes != null)
            {
                var pp = projectPurposes.Where(x => x.Name == purpose.Name).ToList();
                if (1 == pp.Count)
                {
                    return pp.First().Id;
                }
            }

            return Guid.Empty;
        }
        /// <summary>
        /// Validation parameters are filled before project info is loaded in draft mode, which
        /// skips the sync snapshot.
        /// </summary>
        public PWProjectInfo InitializeEmptyDraft(ILogContext logScope, int projectId, bool getEbConfiguration, out Guid projectGuid, out ValidationParameter[] validationParameters)
        {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            return GetPortalProjectInfo(logScope, projectId, out projectGuid, getEbConfiguration, true);
        }

        /// <summary>
        /// Fetches the raw audit for the package and reshapes each model entry into a
        /// PWAuditRecord; the final projection runs lazily as the caller enumerates.
        /// </summary>
        public IEnumerable<PWAuditRecord> GetPackageAuditTrail(ILogContext logScope, PackageId transmittalUri, IDictionary<Guid, EBStorageSettings> ebSettings)
        {
            var packageId = transmittalUri.Id;

            logScope.Log("Client.Operations.GetAudit ({0})", transmittalUri);
            var auditTrail = m_wsgClient.Operations.GetAudit(transmittalUri.BentleyConnectKey, packageId);

            return AuditTrailCollector.CreateModel(logScope, auditTrail, false, ebSettings)
                .Select(a => new PWAuditRecord { User = a.UserName, DateTime = a.TimeStamp, Action = a.Action, Details = a.Details });
        }

        /// <summary>
        /// Matches codes ending in spaced hyphen plus uppercase letters and returns the part before
        /// it; "TR-001 - B" gives "TR-001". The first group is greedy, so "A - B - C" gives "A -
        /// B". Non-matching codes return null.
        /// </summary>
        public string ExtractOriginalTransmittalCodeFromVersion(ILogContext logScope, string packageCode)
        {
            var match = Regex.Match(packageCode, @"^(.+)\s+\-\s+([A-Z]+)$");
            if (!match.Success)
            {
                return null;
            }

            logScope.Log("Success - {0} / {1}", packageCode, match.Groups[1].Value);
            return match.Groups[1].Value;
        }

        /// <summary>
        /// Returns null when the code carries no version suffix; otherwise loads the original
        /// package by its code under a transmittal-scoped log context.
        /// </summary>
        public PWTransmittal GetTransmittalVersionChangedDocuments(ILogContext logScope, PackageId transmittalUri, string packageCode)
        {
            ILogContext requestScope = logScope.CreateTransmittalScope("GetTransmittalVersionChangedDocuments", transmittalUri);
            string origPackage = ExtractOriginalTransmittalCodeFromVersion(logScope, packageCode);
            if (origPackage == null)
            {
                return null;
            }

            return GetTransmittalVersionChangedDocumentsByOriginalCode(requestScope, transmittalUri, origPackage);
        }

        /// <summary>
        /// Finds the outgoing package whose code equals the original code, loads it in full and
        /// merges documents from its related versions into a new transmittal.
        /// </summary>
        private PWTransmittal GetTransmittalVersionChangedDocumentsByOriginalCode(ILogContext logScope, PackageId transmittalUri, string outgoingPackageCode)
        {
            var bcProjectId = transmittalUri.BentleyConnectKey;

            logScope.Log("Client.OutgoingPackages.GetAll ({0}, {1})", bcProjectId, outgoingPackageCode);
            // Only the Id is projected, since the full package is loaded separately next; a
            // missing package returns null rather than throwing.
            var outgoingPackage = m_wsgClient.OutgoingPackages.GetAll(bcProjectId, p => new { p.Id }, x => x.Code == outgoingPackageCode).FirstOrDefault();
            if (outgoingPackage == null)
            {
                return null;
            }

            var package = GetOutgoingPackage(logScope, PackageId.Create(bcProjectId, outgoingPackage.Id)).Package;
            if (package == null)
            {
                throw new Exception(Resources.ErrorPackageNotFound);
            }

            var transmittal = new PWOutgoingTransmittalFromInfo(bcProjectId, package, CurrentUser, true);
            // Harvesting also yields the earliest base file version date, which the merge uses
            // together with the gathered documents and folders.
            var mergedDocsAndFolders = HarvestDocumentsFromRelatedVersions(logScope, bcProjectId, package, out var minBaseFileVersionDate);
            MergeDraftWithProjectWise(transmittal, true, mergedDocsAndFolders, minBaseFileVersionDate);
            return transmittal;
        }

        /// <summary>
        /// Fills validation parameters, resolves the project's key and GUID, then delegates under a
        /// project-scoped log context with the issued, new version and template flags unchanged.
        /// </summary>
        public PWTransmittal GetProjectAndTransmittalInfoByUri(ILogContext logScope, int projectId, PackageId transmittalUri, out PWProjectInfo projectInfo, out Guid projectGuid, out ValidationParameter[] validationParameters, bool isIssuedPackage, bool isNewVersion, bool isTemplate)
        {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();

            string bentleyConnectKey = GetExistingBcProjectId(projectId, out projectGuid);
            return GetProjectAndTransmittalInfoByUri(logScope.CreatePWProjectScope("GetProjectAndTransmittalInfoByUri", projectId), bentleyConnectKey, transmittalUri, out projectInfo, projectGuid, isIssuedPackage, isNewVersion, isTemplate);
        }
    }
}
