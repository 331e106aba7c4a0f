/*
 * Pulls per-document response statuses from the remote service client and writes them into a named
 * text column of the datasource's environment tables, then stores a last-sync timestamp for the
 * project. UpdatePwDocsResponseStatus drives the flow: it resolves the remote project and fetches
 * the statuses changed since the stored time. It then maps document GUIDs to table numbers and
 * project/item numbers in batches of 100 per revision, finds which of those tables hold a matching
 * column and its length, and issues one update per document. The same partial class also forwards
 * RFI accept/reject reactions, lists enabled subprojects, and keeps a static registry of named
 * stopwatches for profiling, keyed by the Guid handed out at start. SQL is built by string
 * formatting, so the column name is tested against a character pattern and quotes in values are
 * doubled before embedding.
 */
using System.Net.Sockets;
using System.ServiceModel;
using Bentley.Bts.Utilities.AsyncBridge;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.IO;
    using System.IO.Compression;
    using System.Linq;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Reflection;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Web;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using ProjectWise.Deliverables.Management.Client.Managed.OpenChallenge;
    using ProjectWise.Deliverables.Management.Client.Managed.Properties;
    using ProjectWise.Deliverables.Management.Client.Managed.RecipientList;
    using ProjectWise.Deliverables.Management.Client.Managed.RefHealing;
    using ProjectWise.Deliverables.Management.Client.Managed.RefHealing.EB;
    using ProjectWise.Deliverables.Management.Client.Managed.RefHealing.ProjectWiseFileExport;
    using ProjectWise.Deliverables.Management.Client.Managed.RfiReply;
    using ProjectWise.Deliverables.Management.Client.Managed.TransmittalPreview;
    using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
    using BTS.Client.Versioning;
    using BRIRIBEX.Model.Enum;
    using BRIRIBEX.Model.Identity;
    using BTSTypes;
    using BTSTypes.Chats;
    using BTSTypes.Operation;
    using BTSTypes.Operation.AttachmentUpload;
    using BTSTypes.Operation.CopySubprojectAttributes;
    using BTSTypes.Operation.CreateTransmittal;
    using BTSTypes.Operation.CreateTransmittalItem;
    using BTSTypes.Operation.DeleteTransmittalItem;
    using BTSTypes.Operation.GetIncomingPackage;
    using BTSTypes.Operation.GetOutgoingPackage;
    using BTSTypes.Operation.ReviewResponse;
    using BTSTypes.Operation.UploadStatus;
    using BTSTypes.Operation.UploadStatusWorkItem;
    using BTSTypes.Operations;
    using BTSTypes.Requests;
    using BTSTypes.Stats;
    using BTS.Client.Identity;
    using BTSTypes.Objects;
    using BTSTypes.Operation.SetTransmittalEditor;
    using BTSTypes.Operations.v2;
    using ProjectWise.Deliverables.Management.Client.Managed.AuditTrailClients;
    using ProjectWise.Deliverables.Management.Client.Managed.RfiReply.Models;
    using Bentley.Connect.Client.API.Packages;
    using Newtonsoft.Json.Linq;
    using WSGSharp;

    using BtsAudit;
    using BTS.Client.Audit.Operations;
    using BTS.Client.Audit.Types.Attributes;

    using UserCallDetails;

    public partial class TransmittalLibrary
    {
        /// <summary>
        /// One document row found in an environment table: ProjectNo and ItemNo select the row in
        /// the update statement, and RespName is the text to write; documents with a null RespName
        /// are skipped by UpdateEnvAttrColumnValues.
        /// </summary>
        protected class DocInfo
        {
            public readonly int ProjectNo;
            public readonly int ItemNo;
            public readonly string RespName;

            public DocInfo(int projectNo, int itemNo, string respName)
            {
                ProjectNo = projectNo;
                ItemNo = itemNo;
                RespName = respName;
            }
        }

        /// <summary>
        /// An environment table plus the precision of the target column, used as the maximum text
        /// length; equality and hashing use only TabNum and TabName, so two values that differ only
        /// in MaxLength compare equal.
        /// </summary>
        protected struct TableInfo
        {
            public readonly int TabNum;
            public readonly string TabName;
            public readonly int MaxLength;

            public TableInfo(int tabNum, string tabName, int maxLength)
            {
                TabNum = tabNum;
                TabName = tabName;
                MaxLength = maxLength;
            }

            public override bool Equals(object obj)
            {
                if (!(obj is TableInfo))
                {
                    return false;
                }

                return Equals((TableInfo)obj);
            }

            public bool Equals(TableInfo other)
            {
                return TabNum == other.TabNum && string.Equals(TabName, other.TabName);
            }

            public override int GetHashCode()
            {
                int hashCode = TabNum;
                // Multiplying by the odd constant 397 before XOR mixes the table number with the
                // name's hash; a null name contributes 0.
                hashCode = (hashCode * 397) ^ (TabName != null ? TabName.GetHashCode() : 0);
                return hashCode;
            }

            public static bool operator ==(TableInfo t1, TableInfo t2)
            {
                return t1.Equals(t2);
            }

            public static bool operator !=(TableInfo t1, TableInfo t2)
            {
                return !t1.Equals(t2);
            }
        }

        private static readonly ProductInfo s_productInfo = new ProductInfo(
            "ProjectWiseDeliverablesManagementConnector",
            Assembly.GetExecutingAssembly().GetName().Version.ToString());

        private static readonly object s_instanceLock = new object();

        /// <summary>
        /// Orders by Revision, then by PwDocId; GetPwEnvTablesForDocsInternal sorts and
        /// binary-searches with this same comparer, which the search needs to be correct. Revisions
        /// 3 and 5 give 3 - 5 = -2, so revision 3 sorts first.
        /// </summary>
        private static readonly Comparer<PwDocsResponseStatus> s_docStatusComp = Comparer<PwDocsResponseStatus>.Create((x, y) =>
            x.Revision == y.Revision ? x.PwDocId.CompareTo(y.PwDocId) : x.Revision - y.Revision);

        /// <summary>
        /// A struct, but Stopwatch and Milestones are reference types, so copies read out of
        /// s_profilerActions still stop the same stopwatch and add to the same list.
        /// </summary>
        [DebuggerDisplay("{ToString()}")]
        internal struct ProfilingAction
        {
            internal string Name;

            internal ProfilingAction(string name)
                : this()
            {
                this.Name = name;
                this.Stopwatch = new Stopwatch();
                this.Milestones = new List<Tuple<string, TimeSpan>>();
                this.Stopwatch.Start();
            }

            internal Stopwatch Stopwatch { get; private set; }

            internal List<Tuple<string, TimeSpan>> Milestones { get; private set; }

            /// <summary>
            /// Prints the total as minutes:seconds (hours are not shown), then each milestone's own
            /// span as its cumulative time minus the previous one. Milestones at 2s and 5s with 7s
            /// total print "- 00:00:02", "- 00:00:03", then "remaining - 00:00:02".
            /// </summary>
            public override string ToString()
            {
                StringBuilder profilingStringBuilder = new StringBuilder();
                profilingStringBuilder.AppendFormat("[{0}] took total {1}:{2:00}", this.Name, this.Stopwatch.Elapsed.Minutes, this.Stopwatch.Elapsed.Seconds);

                TimeSpan timeSum = TimeSpan.Zero;
                foreach (Tuple<string, TimeSpan> milestone in this.Milestones)
                {
                    profilingStringBuilder.AppendFormat("; {0} - {1}", milestone.Item1, milestone.Item2 - timeSum);
                    timeSum = milestone.Item2;
                }

                // The remaining part appears only when at least one milestone with a positive
                // elapsed time exists.
                if (timeSum.Ticks > 0)
                {
                    profilingStringBuilder.AppendFormat("; remaining - {0}", this.Stopwatch.Elapsed - timeSum);
                }

                return profilingStringBuilder.ToString();
            }
        }

        /// <summary>
        /// Static, so shared by every instance; entries live from StartProfilingAction until
        /// FinishProfilingAction removes them.
        /// </summary>
        private static readonly Dictionary<Guid, ProfilingAction> s_profilerActions = new Dictionary<Guid, ProfilingAction>();

        /// <summary>
        /// Stores the time as the string value of property 1 under class PWDM_LAST_SYNC_TIME_GUID
        /// for the project in dms_projprop. With create, a MERGE inserts or updates the row;
        /// without it, a plain update changes nothing if the row is absent. The Oracle form selects
        /// from dual and parenthesises the ON clause. Invariant culture keeps the format's digits
        /// and separators independent of the thread culture.
        /// </summary>
        private void SetLastSyncTime(Datasource ds, ObjectId pwProjectId, DateTime dateTime, bool isOracle, bool create)
        {
            var ts = dateTime.ToString("yyyy.MM.dd HH:mm:ss", CultureInfo.InvariantCulture);
            var sql = isOracle ?
                create ?
                @"Merge into dms_projprop A using (select '{1}' o_projguid, '{0}' as o_classguid, 1 as o_propid, '{2}' as o_stringval from dual)  B
                on (A.o_projguid = B.o_projguid and A.o_classguid = B.o_classguid and A.o_propid = B.o_propid)
                when matched then update set o_stringval = B.o_stringval
                when not matched then insert values(B.o_projguid, B.o_classguid, B.o_propid,0,0,B.o_stringval,'00000000-0000-0000-0000-000000000000');"
                    :
                "update /*dont remove comment*/ dms_projprop set o_stringval = '{2}' where o_classguid = '{0}' and o_projguid = '{1}' and o_propid = 1;"
                :
                create ?
                @"Merge dms_projprop A using (select '{1}' o_projguid, '{0}' as o_classguid, 1 as o_propid, '{2}' as o_stringval)  B
                on A.o_projguid = B.o_projguid and A.o_classguid = B.o_classguid and A.o_propid = B.o_propid
                when matched then update set o_stringval = B.o_stringval
                when not matched then insert values(B.o_projguid, B.o_classguid, B.o_propid,0,0,B.o_stringval,'00000000-0000-0000-0000-000000000000');"
                :
                "update A set o_stringval = '{2}' from dms_projprop A where o_classguid = '{0}' and o_projguid = '{1}' and o_propid = 1;";
            ds.SQL.Execute(string.Format(sql, PWDM_LAST_SYNC_TIME_GUID, pwProjectId.PersistentId, ts));
        }

        /// <summary>
        /// Runs one query for one chunk of quoted GUIDs that share a revision. A GUID matches
        /// either a row's o_origguid or its o_docguid, only for rows whose o_version_seq equals the
        /// revision minus 10000000 and whose project has an environment number above 0. Result
        /// columns are, in order: table number, doc GUID, project number, item number.
        /// </summary>
        private void GetPwEnvTablesForDocsInternal(Datasource ds, string guidsString, int revision, List<PwDocsResponseStatus> docsStatus, Dictionary<int, List<DocInfo>> resultsMap)
        {
            var sql =
                string.Format(
                    @"select C.o_tabno, A.* from
(
select o_origguid doc_guid, o_projectno, o_itemno from dms_doc
where o_origguid in ({0}) and o_version_seq = {1}
union all
select o_docguid doc_guid, o_projectno, o_itemno from dms_doc
where o_docguid in ({0}) and o_version_seq = {1}
) A
   inner join dms_proj B on B.o_projectno = A.o_projectno
   inner join dms_env C on C.o_envno = B.o_envno
where B.o_envno > 0", guidsString, revision - 10000000);
            var pwTabOrder = ds.SQL.Select(sql);

            // Sorts the caller's chunk list in place, which BinarySearch requires; the caller
            // clears the list right after, so the reordering is not seen elsewhere.
            docsStatus.Sort(s_docStatusComp);

            foreach (var pair in pwTabOrder)
            {
                var pwTabNum = (int)pair.Values[0].Data;

                List<DocInfo> list;
                // A table gets a list even when none of its rows match below, so its number still
                // appears among the map's keys.
                if (!resultsMap.TryGetValue(pwTabNum, out list))
                {
                    list = new List<DocInfo>();
                    resultsMap.Add(pwTabNum, list);
                }

                var pwDocGuid = Guid.Parse((string)pair.Values[1].Data);
                // The probe sets only the fields the comparer reads; every doc in the chunk has
                // this revision, so the match comes down to PwDocId. A negative result means the
                // returned GUID is not in the chunk, and that row is dropped.
                var bsearchRes = docsStatus.BinarySearch(new PwDocsResponseStatus
                    {
                        PwDocId = pwDocGuid,
                        Revision = revision
                    }, s_docStatusComp);
                if (bsearchRes >= 0)
                {
                    list.Add(new DocInfo(
                        (int)pair.Values[2].Data,
                        (int)pair.Values[3].Data,
                        docsStatus[bsearchRes].RespName));
                }
            }
        }

        /// <summary>
        /// Groups by revision because each query filters on one version sequence, then sends each
        /// group in chunks of 100 GUIDs. 250 documents of one revision give queries of 100, 100 and
        /// 50 GUIDs; empty input returns an empty map.
        /// </summary>
        protected virtual Dictionary<int, List<DocInfo>> GetPwEnvTablesForDocs(
            Datasource ds, IEnumerable<PwDocsResponseStatus> pwDocGuids)
        {
            var resMap = new Dictionary<int, List<DocInfo>>();

            foreach (var docsPerRev in pwDocGuids.GroupBy(x => x.Revision))
            {
                var counter = 0;
                var guidsString = new StringBuilder();
                var pwDocsChunk = new List<PwDocsResponseStatus>();

                foreach (var doc in docsPerRev)
                {
                    if (counter > 0)
                    {
                        guidsString.Append(',');
                    }

                    guidsString.AppendFormat("'{0}'", doc.PwDocId);
                    pwDocsChunk.Add(doc);

                    if (++counter == 100)
                    {
                        GetPwEnvTablesForDocsInternal(ds, guidsString.ToString(), docsPerRev.Key, pwDocsChunk, resMap);
                        counter = 0;
                        guidsString.Clear();
                        pwDocsChunk.Clear();
                    }
                }

                // Sends the last partial chunk; counter is 0 here only when the group size is a
                // multiple of 100.
                if (counter > 0)
                {
                    GetPwEnvTablesForDocsInternal(ds, guidsString.ToString(), docsPerRev.Key, pwDocsChunk, resMap);
                    guidsString.Clear();
                    pwDocsChunk.Clear();
                }
            }

            return resMap;
        }

        /// <summary>
        /// Returns only those of the given tables that have a column with this name and o_sqltype
        /// 10 or 13, using its precision as the maximum length; documents in tables without such a
        /// column are never updated. The projection is lazy, so the casts run when the caller
        /// enumerates.
        /// </summary>
        protected virtual IEnumerable<TableInfo> GetPwEnvTablesInfo(Datasource ds, string columnName, IEnumerable<int> pwTabIds)
        {
            var tabWhere = string.Join(",", pwTabIds.Select(x => string.Format("'{0}'", x)));

            var results = ds.SQL.Select(string.Format(
                @"select A.o_tabno, A.o_tabname, B.o_precision from dms_tabs A inner join dms_cols B 
   on A.o_tabno = B.o_tabno
 where A.o_tabno in ({0}) and B.o_colname  = '{1}' and B.o_sqltype in (10, 13);",
                tabWhere, columnName.Replace("'", "''")));
            return results.Select(r => new TableInfo(
                (int)r.Values[0].Data,
                (string)r.Values[1].Data,
                (int)r.Values[2].Data));
        }

        private void UpdateEnvAttrColumnValues(Datasource ds, TableInfo tabInfo, string columnName, ICollection<DocInfo> docs)
        {
            // The column name is placed in the statement as an identifier, not a quoted literal,
            // so names containing whitespace or any of = ; , ' * ( ] \ ) are rejected before
            // anything is executed.
            if (Regex.IsMatch(columnName, @"(\s|[=;,'*(\]\\)])"))
            {
                throw new ArgumentOutOfRangeException("columnName");
            }

            foreach (var doc in docs.Where(x => x.RespName != null))
            {
                // Truncates before doubling quotes: with MaxLength 5, "Approved" becomes "Appro",
                // and any quote in the kept part becomes two in the literal.
                var value = (doc.RespName.Length <= tabInfo.MaxLength ? doc.RespName : doc.RespName.Substring(0, tabInfo.MaxLength))
                    .Replace("'", "''");
                var sql = string.Format("update {0} set {1} = '{2}' where o_projectno = {3} and o_itemno = {4};",
                    tabInfo.TabName, columnName.Replace("'", "''"), value, doc.ProjectNo, doc.ItemNo);
                ds.SQL.Execute(sql);
            }
        }

        /// <summary>
        /// Order matters: the last sync time is read before the fetch and written only after all
        /// updates, using the response's TimeStamp, with a MERGE when no earlier value exists. An
        /// early return or an exception leaves the stored time unchanged, so the next call asks for
        /// the same window again.
        /// </summary>
        public void UpdatePwDocsResponseStatus(ILogContext logScope, int projectId, Guid pwProjectId, string columnName, bool isOracle, bool forced)
        {
            logScope.Log("UpdatePwDocsResponseStatus ({0}, {1}, '{2}', {3})", projectId, pwProjectId, columnName, forced ? 1 : 0);

            if (string.IsNullOrWhiteSpace(columnName))
            {
                throw new ArgumentNullException("columnName");
            }

            var bcProjectId = GetExistingBcProjectId(projectId);
            var bcProjectGuid = GetProjectId(logScope, bcProjectId);
            var ds = GetActiveProjectWiseDatasource();
            var pwProject = new ProjectId(pwProjectId);
            var lastSyncTime = GetLastSyncTime(ds, pwProject);

            var response = GetPwDocsResponseStatus(logScope, bcProjectId, bcProjectGuid, lastSyncTime, forced);

            if (response.DidNotAnswer)
            {
                return;
            }

            var dmsEnvsMap = GetPwEnvTablesForDocs(ds, response.DocsResponseStatuses);

            if (dmsEnvsMap.Any())
            {
                // The keys include tables whose document lists are empty; those lead to no
                // statements.
                var envAttrs = GetPwEnvTablesInfo(ds, columnName, dmsEnvsMap.Keys);

                foreach (var envInfo in envAttrs)
                {
                    // Indexing cannot miss because GetPwEnvTablesInfo only returns tables whose
                    // numbers came from these keys.
                    UpdateEnvAttrColumnValues(ds, envInfo, columnName, dmsEnvsMap[envInfo.TabNum]);
                }
            }

            SetLastSyncTime(ds, pwProject, response.TimeStamp, isOracle, !lastSyncTime.HasValue);
        }

        protected virtual GetPwDocsResponseStatusResponse GetPwDocsResponseStatus(ILogContext logScope, string repositoryId, Guid wsgProjectId, DateTime? dateTime, bool forced)
        {
            logScope.Log("Client.Operations.GetPwDocsResponseStatus ({0}, {1})", repositoryId, wsgProjectId);
            return this.m_wsgClient.Operations.GetPwDocsResponseStatus(repositoryId, wsgProjectId, dateTime, forced);
        }

        /// <summary>
        /// Matches the project whose Uri equals the repository id; no match throws with the
        /// resource message, and SingleOrDefault throws if more than one matches.
        /// </summary>
        protected virtual Guid GetProjectId(ILogContext logScope, string repositoryId)
        {
            logScope.Log("Client.Projects.GetAll ({0})", repositoryId);
            var project = this.m_wsgClient.Projects.GetAll(repositoryId, proj => proj.Id, proj => proj.Uri == repositoryId)
                .SingleOrDefault();

            if (project == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            return project.Id;
        }

        public ICollection<Guid> GetEnabledSubprojectsByFolder(ILogContext logScope, Guid parentFolder)
        {
            // An empty Guid means no parent folder, so all enabled projects are returned instead
            // of the children returned by SelectChilds.
            if (parentFolder == Guid.Empty)
            {
                return GetEnabledProjects(logScope);
            }

            var ds = GetActiveProjectWiseDatasource();

            var subprojectIds = ds.Projects.SelectChilds(new ProjectId(parentFolder))
                .Select(x => x.Id.PersistentId).ToArray();

            return this.GetEnabledProjects(logScope, subprojectIds);
        }

        /// <summary>
        /// Sends a ReOpened reaction with the optional new due date, then refetches the outgoing
        /// RFI so the returned responses reflect the server's state after the reaction.
        /// </summary>
        public IEnumerable<PWRFIResponse> RejectRFIAnswer(ILogContext logScope, PackageId rfiUri, Guid responseId, string comments, DateTime? newDueDate)
        {
            logScope.Log("Client.Operations.SendQuestionAnswerReactionV2 ({0}, {1})", rfiUri, responseId);

            this.m_wsgClient.Operations.SendQuestionAnswerReactionV2(rfiUri.BentleyConnectKey, responseId, PackageQuestionAnswerReactionType.ReOpened, comments, newDueDate);

            return GetOutgoingRFI(logScope, rfiUri).Responses;
        }

        /// <summary>
        /// Same as RejectRFIAnswer but sends Accepted and no due date.
        /// </summary>
        public IEnumerable<PWRFIResponse> AcceptRFIAnswer(ILogContext logScope, PackageId rfiUri, Guid responseId, string comments)
        {
            logScope.Log("Client.Operations.SendQuestionAnswerReactionV2 ({0}, {1})", rfiUri, responseId);

            this.m_wsgClient.Operations.SendQuestionAnswerReactionV2(rfiUri.BentleyConnectKey, responseId, PackageQuestionAnswerReactionType.Accepted, comments);

            return GetOutgoingRFI(logScope, rfiUri).Responses;
        }

        // Profiling stuff

        public static Guid StartProfilingAction(string name)
        {
            var uuid = Guid.NewGuid();
            s_profilerActions.Add(uuid, new ProfilingAction(name));
            return uuid;
        }

        /// <summary>
        /// An unknown or already finished id returns 0; a finished id is removed, so finishing it
        /// twice yields 0 the second time.
        /// </summary>
        public static long FinishProfilingAction(Guid actionId)
        {
            if (!s_profilerActions.ContainsKey(actionId))
            {
                return 0;
            }

            var action = s_profilerActions[actionId];
            action.Stopwatch.Stop();

            s_profilerActions.Remove(actionId);

            return action.Stopwatch.ElapsedMilliseconds;
        }

        /// <summary>
        /// Adds the milestone to every active action at once, each stamped with its own elapsed
        /// time; only the lists change during the loop, not the dictionary.
        /// </summary>
        public static void SetProfilingActionMilestone(string milestoneName)
        {
            foreach (var id2a in s_profilerActions)
            {
                var aux = id2a.Value;
                aux.Milestones.Add(new Tuple<string, TimeSpan>(milestoneName, id2a.Value.Stopwatch.Elapsed));
            }
        }
    }
}
