/*
 * Maps local datasource projects to their remote project keys and back, and turns remote project
 * settings into project info objects for transmittal work. Local lookups run SQL through ds.SQL
 * against dms_projprop rows of the BC_PROJECT_CLASS_GUID class, while remote calls go through
 * m_wsgClient, and each call is logged on the passed log context first. GetPortalProjectInfo
 * resolves a local project id to its key, loads transmittal settings or draft data, and falls back
 * to a bare project from GetProjectByBcKey when neither exists. Other members copy forwarded
 * responses, read a package's audit trail, and rebuild a version's changed documents from the
 * package whose code the version code was built from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using BTSTypes;
using BTSTypes.Operations;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using ProjectWise.SqlQuery;
using Attribute = BTSTypes.Attribute;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    /// <summary>
    /// Transmittal packages manager class
    /// </summary>
    public partial class TransmittalLibrary
    {
        #region copy forwarded responses

        /// <summary>
        /// Hands the submittal's key, its id and the forwarded guids to the remote
        /// CopyForwardedResponses operation with false as the last flag, and returns that response
        /// unchanged.
        /// </summary>
        public BTSTypes.Operations.CopyForwardedResponsesResponse CopyForwardedTrResponses(ILogContext logScope, ICollection<Guid> forwardedTrGuids, PackageId submittalUri)
        {
            logScope.Log("Client.OutgoingRFIs.CopyForwardedResponses ({0})", submittalUri);

            var response = m_wsgClient.Operations.CopyForwardedResponses(submittalUri.BentleyConnectKey, submittalUri.Id, forwardedTrGuids, false);

            return response;
        }

        #endregion //copy forwarded responses

        #region GetEnabledProjects

        /// <summary>
        /// Narrows the given local project guids in three steps: read their stored keys from the
        /// active datasource, keep the keys of enabled projects that GetAllOwnedProjects returns,
        /// then pass those keys with the datasource to GetPwGuids.
        /// </summary>
        public ICollection<Guid> GetEnabledProjects(ILogContext logScope, Guid[] pwProjectsFilter)
        {

            // A null filter throws, while an empty one returns an empty array before the
            // datasource or the service is touched.
            if (pwProjectsFilter == null)
            {
                throw new ArgumentException("pwProjectsFilter is null");
            }

            if (pwProjectsFilter.Length == 0)
            {
                return new Guid[0];
            }

            Datasource pwActiveDS = GetActiveProjectWiseDatasource();

            var bcKeys = GetBCProjectsIds(pwActiveDS, pwProjectsFilter);
            // When none of the filtered projects has a stored key, the remote project list is
            // never requested.
            if (bcKeys.Count <= 0)
            {
                return new Guid[0];
            }

            logScope.Log("Client.Operations.GetAllOwnedProjects");
            // A project is kept only if IsEnabled is true and its key is among bcKeys; bcKeys is a
            // List, so each Contains check scans it.
            var enabledProjects = m_wsgClient.Operations.GetAllOwnedProjects().Where(x => x.IsEnabled && bcKeys.Contains(x.BentleyConnectKey)).Select(x => x.BentleyConnectKey).ToList();

            return GetPwGuids(pwActiveDS, enabledProjects); ;
        }

        #endregion //GetEnabledProjects

        #region GetPortalProjectInfo

        /// <summary>
        /// Returns null when the project has no key row and throws when it has several, as
        /// GetBCProjectId decides.
        /// </summary>
        public string GetPortalProjectBcKey(int projectId)
        {
            Datasource ds = GetActiveProjectWiseDatasource();
            var projectIdObj = ds.Projects.MakeFromLocalId(projectId);
            return GetBCProjectId(ds, projectIdObj);
        }

        private string GetBCProjectId(Datasource ds, ProjectId pwProjectId)
        {
            // Reads the key string stored for one project by its persistent id; one row is
            // expected, none means no key, and more than one is an error.
            var rows = ds.SQL.Select(string.Format(@"select o_stringval
                                                    from dms_projprop
                                                    where o_projguid = '{1}' and o_classguid = '{0}' and o_propid = 4", BC_PROJECT_CLASS_GUID, pwProjectId.PersistentId));
            if (rows.Length > 1)
                throw new Exception(Resources.TransmittalLibrary_GetBCProjectId_Multiple_records_were_found);

            if (rows.Length <= 0)
            {
                return null;
            }

            return (string)rows[0].Values[0].Data;
        }

        private ICollection<string> GetBCProjectsIds(Datasource ds, ICollection<Guid> pwProjectIds)
        {
            var result = new List<string>();

            var length = pwProjectIds.Count;
            if (length == 0)
            {
                return result;
            }

            // Queries in batches of at most 100 guids per IN list; for 250 guids, i takes 0, 100
            // and 200, giving batches of 100, 100 and 50. Projects without a row add nothing, so
            // the result can be shorter than the input, and its order follows the returned rows.
            for (var i = 0; i < length; i += 100)
            {
                var strGuids = string.Join(",", pwProjectIds.Skip(i).Take(100).Select(x => string.Format("'{0}'", x)));
                var rows = ds.SQL.Select(string.Format(@"select o_stringval
                                                            from dms_projprop
                                                            where o_projguid in ({1}) and o_classguid = '{0}' and o_propid = 4", BC_PROJECT_CLASS_GUID, strGuids));
                result.AddRange(rows.Select(row => (string)row.Values[0].Data));
            }

            return result;
        }

        private string GetExistingBcProjectId(Datasource ds, ProjectId pwProjectId)
        {
            // Same lookup as GetBCProjectId, but a project with no key throws ErrorProjectNotFound
            // instead of returning null.
            var repositoryId = GetBCProjectId(ds, pwProjectId);
            if (repositoryId == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            return repositoryId;
        }

            private int GetIdByUri(ILogContext logScope, Datasource ds, string repositoryId, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            // Finds local project numbers and guids whose stored key equals repositoryId; a null
            // id is searched as an empty string, and each single quote is doubled so it stays
            // inside the SQL literal.
            var rows = ds.SQL.Select(@"select p.o_projectno, p.o_projguid
                                                    from dms_proj p 
                                                    inner join dms_projprop pp on pp.o_projguid = p.o_projguid 
                                                    where pp.o_stringval = '" + (repositoryId ?? string.Empty).Replace("'", "''") + @"' and pp.o_classguid = '" + BC_PROJECT_CLASS_GUID + @"' and pp.o_propid = 4");

            // Exactly one row gives its project number, no rows give -1, and several rows are
            // resolved through FindPrimaryProjectId using a map from each row's project guid to
            // its number.
            if (rows.Length != 1)
            {
                if (rows.Length > 1)
                {
                    return FindPrimaryProjectId(logScope, repositoryId,
                        rows.Select(r => r.Values)
                            .ToDictionary(v => new Guid(v[1].Data.ToString()), v => (int)v[0].Data),
                        cacheGuidToPrimaryId);
                }

                return -1;
            }

            return (int)(rows[0].Values[0].Data);
        }

        private int FindPrimaryProjectId(ILogContext logScope, string bcProjectId, IDictionary<Guid, int> associatedProjects, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            // The cache maps a key to the number chosen for it, so the remote lookup runs at most
            // once per key for a given cache dictionary.
            if (cacheGuidToPrimaryId.ContainsKey(bcProjectId))
            {
                return cacheGuidToPrimaryId[bcProjectId];
            }

            var primaryProjectGuid = FindPrimaryProjectId(logScope, bcProjectId);
            // When the remote side yields no guid, -1 is returned and nothing is cached, so a
            // later call retries the lookup.
            if (Guid.Empty == primaryProjectGuid)
                return -1;
            // If the remote guid matches none of the local rows, the first entry the dictionary
            // enumerates is used; for rows A→12 and B→15 and a remote guid C, the result is
            // whichever of 12 or 15 comes first.
            if (!associatedProjects.ContainsKey(primaryProjectGuid))
                primaryProjectGuid = associatedProjects.First().Key;

            cacheGuidToPrimaryId[bcProjectId] = associatedProjects[primaryProjectGuid];
            return cacheGuidToPrimaryId[bcProjectId];
        }

        private Guid FindPrimaryProjectId(ILogContext logScope, string bcProjectId)
        {
            logScope.Log("Client.Projects.Get ({0})", bcProjectId);
            // Fetches only the attribute names and values of the remote project whose Uri equals
            // the key, then reads its "PW_PROJ_ID" guid attribute; a missing project gives
            // Guid.Empty.
            var wsgProject = m_wsgClient.Projects.Get(bcProjectId, p => new
                {
                    Attributes = p.Attributes.Select(a => new { a.Name, a.Value })
                },
                x => x.Uri == bcProjectId);

            if (null == wsgProject)
            {
                return Guid.Empty;
            }

            return PWPackageBase.GetGuidProjectAttribute(wsgProject.Attributes, "PW_PROJ_ID");
        }

        public TransmittalTypes.PWProjectInfo GetPortalProjectInfo(ILogContext logScope, int projectId, out Guid projectGuid, bool getEbConfiguration)
        {
            // Public entry that always takes the non-draft path.
            return GetPortalProjectInfo(logScope, projectId, out projectGuid, getEbConfiguration, false);
        }

        private PWProjectInfo GetPortalProjectInfo(ILogContext logScope, int projectId, out Guid projectGuid, bool getEbConfiguration, bool isForDraft)
        {
            // Resolves the key and local guid first, then wraps the log context in a project scope
            // used by every later remote call.
            var wsgPrUri = GetExistingBcProjectId(projectId, out projectGuid);
            ILogContext extendedScope = LogContextHelper.CreatePWProjectScope(logScope, "GetProjectDataStorageSettings", projectId);
            return GetPortalProjectInfo(extendedScope, wsgPrUri, projectGuid, projectId, getEbConfiguration, isForDraft);
        }

        private TransmittalTypes.PWProjectInfo GetPortalProjectInfo(ILogContext logScope, string bentleyConnectKey, Guid projectGuid, int projectId, bool getEbConfiguration, bool isForDraft)
        {
            // Drafts read project data through GetTransmittalProjectForDrafts, other requests
            // through GetTransmittalProjectSettings; either may return null.
            var wsgProject = isForDraft ? GetTransmittalProjectForDrafts(logScope, bentleyConnectKey) : GetTransmittalProjectSettings(logScope, bentleyConnectKey);
            SyncSnapshot trSnapshot = null;
            ProjectParticipant[] removedParticipants = null;

            if (wsgProject == null)
            {
                logScope.Log("Client.Operations.GetProjectByBcKey ({0})", bentleyConnectKey);
                // Fallback when no settings exist: the key must parse as a Guid, and the resulting
                // project carries only the manager's email, with no snapshot and no removed
                // participants.
                var wsgPr = m_wsgClient.Operations.GetProjectByBcKey(new Guid(bentleyConnectKey));
                if (wsgPr == null)
                {
                    throw new Exception(Resources.ErrorProjectNotFound);
                }

                wsgProject = wsgPr.Project ?? new Project();
                wsgProject.ProjectManager = new ProjectParticipant
                {
                    UserInfo = new UserInfo
                    {
                        Email = wsgPr.ManagerEmail
                    }
                };
            }
            else
            {
                // Inactive participants are collected before the participant array is overwritten
                // with the active ones, so both lists reach ReadProjectInfo.
                removedParticipants = wsgProject.ProjectParticipants.Where(x => !x.IsActive).ToArray();
                wsgProject.ProjectParticipants = wsgProject.ProjectParticipants.Where(x => x.IsActive).ToArray();
                CheckProjectCode(logScope, bentleyConnectKey, projectId, wsgProject.Id, wsgProject.Code);
                if (!isForDraft)
                {
                    // The sync snapshot is loaded only for non-draft requests; drafts pass null.
                    trSnapshot = SyncSnapshot.Load(logScope, m_wsgClient, bentleyConnectKey, wsgProject.Id);
                }
            }

            return ReadProjectInfo(logScope, wsgProject, CurrentUser, projectGuid, trSnapshot, getEbConfiguration, removedParticipants);
        }

        public BTSTypes.PWDataStorage GetProjectDataStorageSettings(ILogContext logScope, int projectId)
        {
            Guid projectGuid;

            // The out guid is required by GetExistingBcProjectId but is not used afterwards.
            var repositoryId = GetExistingBcProjectId(projectId, out projectGuid);

            logScope = LogContextHelper.CreatePWProjectScope(logScope, "GetProjectDataStorageSettings", projectId);
            logScope.Log("Client.Projects.GetAll ({0})", repositoryId);

            // SingleOrDefault throws if more than one project matches the Uri and returns null for
            // none, which is turned into ErrorProjectNotFound.
            var wsgPr = m_wsgClient.Projects.GetAll(repositoryId, p => p.Attributes, filter: x => x.Uri == repositoryId).SingleOrDefault();
            if (wsgPr == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            // A missing "PW_PROJ_STORAGE" attribute gives null, which is passed straight to
            // PWDataStorage.GetObject.
            var storageUri = PWPackageBase.GetStringProjectAttribute(wsgPr.Attributes, "PW_PROJ_STORAGE", null);

            return PWDataStorage.GetObject(storageUri);
        }
        #endregion

        private TransmittalTypes.PWProjectInfo ReadProjectInfo(ILogContext logScope, Project wsgProject, string currentUser, Guid projectGuid, SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null)
        {
            // Adds the shared client and the portal uri from UrlProvider to the arguments the
            // translator needs.
            return ProjectInfoTranslator.ReadProjectInfo(m_wsgClient, logScope, wsgProject, UrlProvider.PortalUri, currentUser, projectGuid, snapshot, getEbConfiguration, removedParticipants);
        }

        #region CheckProjectCode



        /// <summary>
        /// Only a remote code that parses as a Guid is replaced, by the local project id padded to
        /// nine digits, e.g. 42 becomes "000000042"; any other code is left untouched. The update
        /// sends only the Code field, selected by x =&gt; x.Code.
        /// </summary>
        private void CheckProjectCode(ILogContext logScope, string repositoryId, int projectId, Guid wsgPrGuid, string wsgPrCode)
        {
            Guid prGuid;
            if (!Guid.TryParse(wsgPrCode, out prGuid))
            {
                return;
            }

            var prCode = projectId.ToString("000000000");
            logScope.Log("Client.Projects.Update ({0}, {1}, {2})", repositoryId, wsgPrGuid, prCode);
            m_wsgClient.Projects.Update(repositoryId, wsgPrGuid, new Project { Code = prCode }, x => x.Code);
            
        }

        #endregion //CheckProjectCode

        private static Guid LoadOutgoingTransmittalPurposeId(ProjectPurpose[] projectPurposes, TransmittalPurpose purpose)
        {
            // Returns the id of the one project purpose whose name equals the purpose's name; a
            // null name, a null array, no match or several matches all give Guid.Empty.
            if (purpose.Name != null && projectPurposes != null)
            {
                var projectRels = projectPurposes.Where(x => x.Name == purpose.Name).ToList();
                if (projectRels.Count == 1)
                {
                    return projectRels.First().Id;
                }
            }
            return Guid.Empty;
        }

        public TransmittalTypes.PWProjectInfo InitializeEmptyDraft(ILogContext logScope, int projectId, bool getEbConfiguration, out Guid projectGuid, out ValidationParameter[] validationParameters)
        {
            // Validation parameters come from the translator on their own, before the draft path
            // loads project data without a sync snapshot.
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            return GetPortalProjectInfo(logScope, projectId, out projectGuid, getEbConfiguration, true);
        }

        #region GetPackageAuditTrail

        public IEnumerable<TransmittalTypes.PWAuditRecord> GetPackageAuditTrail(ILogContext logScope, PackageId transmittalUri, IDictionary<Guid, EBStorageSettings> ebSettings)
        {
            var wsgTrId = transmittalUri.Id;

            logScope.Log("Client.Operations.GetAudit ({0})", transmittalUri);
            // Raw audit records are turned into a model by AuditTrailCollector with false and the
            // storage settings, then copied field by field into PWAuditRecord objects.
            var wsgRecords = m_wsgClient.Operations.GetAudit(transmittalUri.BentleyConnectKey, wsgTrId);

            var records = Helpers.AuditTrailCollector.CreateModel(wsgRecords, false, ebSettings);

            // The projection is deferred, so the mapping runs only when the caller enumerates the
            // result.
            return records.Select(a => new TransmittalTypes.PWAuditRecord
            {
                User = a.UserName,
                DateTime = a.TimeStamp,
                Action = a.Action,
                Details = a.Details
            });
        }

        #endregion //GetPackageAuditTrail





        #region Get previous version changed documents
        public string ExtractOriginalTransmittalCodeFromVersion(ILogContext logScope, string packageCode)
        {
            // Matches a code ending in whitespace, a hyphen, whitespace and uppercase letters, and
            // keeps what comes before; "TR-001 - B" gives "TR-001", while "TR-001-B" gives null.
            // Because .+ is greedy, "A - B - C" gives "A - B".
            Match match = Regex.Match(packageCode, "^(.+)\\s+\\-\\s+([A-Z]+)$");
            if (!match.Success)
            {
                return null;
            }

            logScope.Log("Success - {0} / {1}", packageCode, match.Groups[1].Value);
            return match.Groups[1].Value;

        }

        public PWTransmittal GetTransmittalVersionChangedDocuments(ILogContext logScope, PackageId transmittalUri, string packageCode)
        {
            var extendedScope = LogContextHelper.CreateTransmittalScope(logScope, "GetTransmittalVersionChangedDocuments", transmittalUri);

            // A code that doesn't look like a version returns null without any remote call;
            // extraction logs on the outer scope, the lookup on the transmittal scope.
            var originalPackageCode = ExtractOriginalTransmittalCodeFromVersion(logScope, packageCode);
            if (originalPackageCode == null)
            {
                return null;
            }

            return GetTransmittalVersionChangedDocumentsByOriginalCode(extendedScope, transmittalUri, originalPackageCode);
        }

        private PWTransmittal GetTransmittalVersionChangedDocumentsByOriginalCode(ILogContext logScope, PackageId transmittalUri, string outgoingPackageCode)
        {
            var wsgPrBcKey = transmittalUri.BentleyConnectKey;

            logScope.Log("Client.OutgoingPackages.GetAll ({0}, {1})", wsgPrBcKey, outgoingPackageCode);
            // Looks up the original package in the same project by exact code, fetching only its
            // Id; the first match is used and no match returns null.
            var wsgTransmittal = m_wsgClient.OutgoingPackages.GetAll(wsgPrBcKey, p => new { p.Id }, filter: x => x.Code == outgoingPackageCode).FirstOrDefault();
            if (wsgTransmittal == null)
            {
                return null;
            }//if

            // The full package is loaded only after the id lookup succeeds, and a response without
            // a package throws ErrorPackageNotFound.
            var wsgResponse = GetOutgoingPackage(logScope, PackageId.Create(wsgPrBcKey, wsgTransmittal.Id));
            var package = wsgResponse.Package;
            if (package == null)
            {
                throw new Exception(Resources.ErrorPackageNotFound);
            }

            var transmittalInfo = new PWOutgoingTransmittalFromInfo(wsgPrBcKey, package, CurrentUser, true);

            DateTime creationDate;
            // Harvesting must run before the merge because it sets creationDate, which the merge
            // then uses to combine the related versions' documents into transmittalInfo.
            var documents = HarvestDocumentsFromRelatedVersions(logScope, wsgPrBcKey, package, out creationDate); ;
            MergeDraftWithProjectWise(transmittalInfo, true, documents, creationDate);

            return transmittalInfo;
        }
        #endregion
    }
}
