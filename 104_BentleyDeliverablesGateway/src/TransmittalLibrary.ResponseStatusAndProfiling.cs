/*
 * Copies per-document response statuses from the service into an environment attribute column of
 * the local datasource. UpdatePwDocsResponseStatus validates the column name, reads the last sync
 * time, and fetches the statuses changed since then. It groups the documents by table, runs one
 * SQL UPDATE per document through UpdateEnvAttrColumnValues, and stores the new sync time. Also in
 * this part: accepting or rejecting RFI answers, followed by a re-read of the RFI; launching
 * portal URLs for PDF markups and supply-chain links; and a static profiler. The profiler's
 * running actions live in one dictionary shared by all instances, and each action must be started
 * before milestones are set or it is finished.
 */
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using WSGSharp;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using BRIRIBEX.Model.Enum;
using Microsoft.Extensions.Logging.Abstractions;

namespace Bentley.Deliverables.Gateway
{
    /// <summary>
    /// TransmittalLibrary for ProjectWise
    /// </summary>
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        #region Private type

        /// <summary>
        /// One document row to update, identified by project number and item number, together with
        /// the response name to write. Rows with a null RespName are skipped.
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
        /// Identifies an environment table by number and name. MaxLength is the limit used to
        /// truncate written values, and it takes no part in equality, so two infos differing only
        /// in MaxLength compare equal.
        /// </summary>
        protected struct TableInfo : IEquatable<TableInfo>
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
                return TabNum == other.TabNum && string.Equals(TabName, other.TabName, StringComparison.Ordinal);
            }

            public override int GetHashCode()
            {
                // The hash uses only the two fields that Equals compares, so equal values hash
                // alike. A null TabName contributes 0.
                return (TabNum * 397) ^ (TabName != null ? TabName.GetHashCode() : 0);
            }

            /// <summary>
            /// Both operators delegate to Equals(TableInfo), so they follow the same
            /// TabNum-and-ordinal-name rule.
            /// </summary>
            public static bool operator ==(TableInfo t1, TableInfo t2)
            {
                return t1.Equals(t2);
            }

            public static bool operator !=(TableInfo t1, TableInfo t2)
            {
                return !t1.Equals(t2);
            }
        }

        #endregion

        #region Private consts

        /// <summary>
        /// Built once per process from the executing assembly's version string.
        /// </summary>
        private static readonly ProductInfo s_productInfo = new ProductInfo("ProjectWiseDeliverablesManagementConnector", Assembly.GetExecutingAssembly().GetName().Version.ToString());
        private static readonly object s_instanceLock = new object();

        /// <summary>
        /// Orders statuses by Revision, then by PwDocId when revisions are equal. For example, (rev
        /// 1, id 9) sorts before (rev 2, id 3), and (rev 2, id 3) sorts before (rev 2, id 7).
        /// </summary>
        private static readonly Comparer<BTSTypes.Operations.PwDocsResponseStatus> s_docStatusComp = Comparer<BTSTypes.Operations.PwDocsResponseStatus>
                                                                                                     .Create((x, y) => x.Revision == y.Revision ? x.PwDocId.CompareTo(y.PwDocId) : x.Revision - y.Revision);

        #endregion

        #region Private methods

        /// <summary>
        /// Issues one UPDATE per document with a response name, each one sent separately through
        /// ds.SQL.Execute.
        /// </summary>
        private void UpdateEnvAttrColumnValues(ProjectWise.Datasource ds, TableInfo tabInfo, string columnName, ICollection<DocInfo> docs)
        {
            // The column name is placed directly into the SQL text, so any whitespace or any of =
            // ; , ' * ( ] \ ) is rejected. For example, "resp status" or "a;b" throws
            // ArgumentOutOfRangeException.
            if (Regex.IsMatch(columnName, @"(\s|[=;,'*(\]\\)])"))
            {
                throw new ArgumentOutOfRangeException(nameof(columnName));
            }

            foreach (var doc in docs.Where(x => x.RespName != null))
            {
                // Values are first cut to the table's MaxLength and then have single quotes
                // doubled. For example, with MaxLength 5, "Accepted" becomes "Accep", and "O'Ne"
                // becomes "O''Ne". Quotes therefore count only once toward the limit.
                var value = (doc.RespName.Length <= tabInfo.MaxLength
                    ? doc.RespName
                    : doc.RespName.Substring(0, tabInfo.MaxLength)
                ).Replace("'", "''");
                // The row is matched on o_projectno and o_itemno, taken from the DocInfo.
                var sql = string.Format("update {0} set {1} = '{2}' where o_projectno = {3} and o_itemno = {4};",
                    tabInfo.TabName, columnName.Replace("'", "''"), value, doc.ProjectNo, doc.ItemNo);
                ds.SQL.Execute(sql);
            }
        }

        #endregion

        #region ProjectWise RFI responses check

        /// <summary>
        /// Adds environment attribute with "response status" of all WSG documents in a project
        /// </summary>
        /// <param name="logScope">Interface for conditional logging</param>
        /// <param name="projectId">ProjectWise project ID</param>
        /// <param name="pwProjectId">ProjectWise project RepositoryId</param>
        /// <param name="columnName">Name of environment attribute</param>
        /// <param name="isOracle">Sent when connecting to ORACLE database from x86 architecture of application</param>
        /// <param name="forced">Don't check the last sync time before API call.</param>
        public void UpdatePwDocsResponseStatus(ILogContext logScope, int projectId, Guid pwProjectId, string columnName, bool isOracle, bool forced)
        {
            logScope.Log(@"UpdatePwDocsResponseStatus ({0}, {1}, '{2}', {3})", projectId, pwProjectId, columnName, forced ? 1 : 0);

            // A blank column name is rejected before any service or datasource call is made.
            if (string.IsNullOrWhiteSpace(columnName))
            {
                throw new ArgumentNullException(nameof(columnName));
            }

            string connProjectIdStr = GetExistingBcProjectId(projectId);
            if (!Guid.TryParse(connProjectIdStr, out var connectProjectId))
            {
                m_logger.LogError("({ConnectProjectId})could not be parsed to Guid", connProjectIdStr);
                throw new FormatException(Resources.Failed_To_Parse_Guid);
            }

            var ds = GetActiveProjectWiseDatasource();
            var pwId = new ProjectWise.ProjectId(pwProjectId);
            // lastSyncTime is null when none is recorded. The service receives it as the lower
            // bound unless forced is set.
            var lastSyncTime = GetLastSyncTime(ds, pwId);
            BTSTypes.Operations.GetPwDocsResponseStatusResponse response = GetPwDocsResponseStatus(logScope, connProjectIdStr, connectProjectId, lastSyncTime, forced);
            // When the service did not answer, the sync time is left unchanged, so the next run
            // asks again from the same point.
            if (response.DidNotAnswer)
            {
                return;
            }

            // The result is keyed by environment table number, which matches the
            // tableDocInfos[tabInfo.TabNum] lookup below.
            var tableDocInfos = GetPwEnvTablesForDocs(ds, response.DocsResponseStatuses);
            if (tableDocInfos.Any())
            {
                // The table info is looked up only for the tables that hold the returned
                // documents, and it supplies each table's name and MaxLength.
                var tabInfos = GetPwEnvTablesInfo(ds, columnName, tableDocInfos.Keys);
                foreach (var tabInfo in tabInfos)
                {
                    UpdateEnvAttrColumnValues(ds, tabInfo, columnName, tableDocInfos[tabInfo.TabNum]);
                }
            }
            // The service's timestamp is stored even when no documents were returned. The last
            // argument is true only when no earlier sync time was read.
            SetLastSyncTime(ds, pwId, response.TimeStamp, isOracle, !lastSyncTime.HasValue);
        }

        /// <summary>
        /// Gets the list of response statuses for each document in a project or for a single document if PW Doc ID is present.
        /// </summary>
        /// <param name="logScope">Interface for conditional logging</param>
        /// <param name="repositoryId">ProjectWise project RepositoryId</param>
        /// <param name="wsgProjectId">WSG project UUID</param>
        /// <param name="dateTime">The date of last synchronization.(Optional)</param>
        /// <param name="forced">Don't check the last sync time before API call</param>
        protected virtual BTSTypes.Operations.GetPwDocsResponseStatusResponse GetPwDocsResponseStatus(ILogContext logScope, string repositoryId, Guid wsgProjectId, DateTime? dateTime, bool forced)
        {
            logScope.Log(@"Client.Operations.GetPwDocsResponseStatus ({0}, {1})", repositoryId, wsgProjectId);
            // This call is virtual, so a subclass can replace the service call, for example in
            // tests.
            return m_wsgClient.Operations.GetPwDocsResponseStatus(repositoryId, wsgProjectId, dateTime, forced);
        }

        /// <summary>
        /// Get the id of a BentleyConnect project from the id of a PW project
        /// </summary>
        /// <param name="repositoryId">ProjectWise project RepositoryId</param>
        /// <returns>BentleyConnect project Id</returns>
        protected virtual Guid GetProjectId(ILogContext logScope, string repositoryId)
        {
            logScope.Log(@"Client.Projects.GetAll ({0})", repositoryId);
            // SingleOrDefault throws InvalidOperationException if more than one project has this
            // Uri. No match gives null, which is reported as project not found.
            var result = m_wsgClient.Projects.GetAll(repositoryId, x => x.Id, x => x.Uri == repositoryId)
                .SingleOrDefault();
            if (result == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }
            return result.Id;
        }

        #endregion

        #region RFIs

        /// <summary>
        /// Gets subprojects for the given folder
        /// </summary>
        /// <param name="logScope">Interface for conditional logging</param>
        /// <param name="parentFolder">Parent folder</param>
        public ICollection<Guid> GetEnabledSubprojectsByFolder(ILogContext logScope, Guid parentFolder)
        {
            // An empty parent folder means no filter, so all enabled projects are returned.
            if (parentFolder == Guid.Empty)
            {
                return GetEnabledProjects(logScope);
            }

            Guid[] subprojects;
            var ds = GetActiveProjectWiseDatasource();
            var projectProperties = ds.Projects.SelectChilds(new ProjectWise.ProjectId(parentFolder), null, true);

            // Only the persistent GUIDs of the child projects are passed on to be filtered down to
            // the enabled ones.
            subprojects = projectProperties.Select(x => x.Id.PersistentId).ToArray();

            return GetEnabledProjects(logScope, subprojects);
        }

        /// <summary>
        /// Rejects received RFI answer
        /// </summary>
        /// <param name="logScope">Interface for conditional logging</param>
        /// <param name="rfiUri">RFI BentleyConnect URI</param>
        /// <param name="responseId">RFI response ID</param>
        /// <param name="comments">Rejection comments</param>
        /// <param name="newDueDate">If given, reopens forwarded RFI with this new due date</param>
        public IEnumerable<PWRFIResponse> RejectRFIAnswer(ILogContext logScope, PackageId rfiUri, Guid responseId, string comments, DateTime? newDueDate)
        {
            logScope.Log(@"Client.Operations.SendQuestionAnswerReactionV2 ({0}, {1})", rfiUri, responseId);
            // newDueDate is passed only on rejection. The RFI is then fetched again so the
            // returned responses reflect the reaction.
            m_wsgClient.Operations.SendQuestionAnswerReactionV2(rfiUri.BentleyConnectKey, responseId, PackageQuestionAnswerReactionType.Rejected, comments, newResponseDueDate: newDueDate);

            return GetOutgoingRFI(logScope, rfiUri).Responses;
        }

        /// <summary>
        /// Accepts received RFI answer
        /// </summary>
        /// <param name="logScope">Interface for conditional logging</param>
        /// <param name="rfiUri">RFI BentleyConnect URI</param>
        /// <param name="responseId">RFI response ID</param>
        /// <param name="comments">Accepting comments</param>
        public IEnumerable<PWRFIResponse> AcceptRFIAnswer(ILogContext logScope, PackageId rfiUri, Guid responseId, string comments)
        {
            logScope.Log(@"Client.Operations.SendQuestionAnswerReactionV2 ({0}, {1})", rfiUri, responseId);
            // Acceptance takes no new due date. It then makes the same re-read as rejection.
            m_wsgClient.Operations.SendQuestionAnswerReactionV2(rfiUri.BentleyConnectKey, responseId, PackageQuestionAnswerReactionType.Accepted, comments);

            return GetOutgoingRFI(logScope, rfiUri).Responses;
        }

        #endregion

        #region PDF markups

        public void NavigateToPdfMarkup(ILogContext logScope, PackageId transmittalUri, bool isIncoming, Guid itemId, PweNavigateToPdfMarkupFrom navigatingFrom)
        {
            // The portal URI keeps its scheme and host, while its path is replaced. The query set
            // below replaces any query it had.
            var uriBuilder = new UriBuilder(m_connection.PortalUri)
            {
                Path = "PwePlugin/NavigateToPdfMarkup"
            };

            var packageType = isIncoming ? PweNavigateToPdfMarkupPackageType.Incoming : PweNavigateToPdfMarkupPackageType.Outgoing;

            // The package type and navigation origin are written as their enum names. The ids are
            // written in their default string form.
            uriBuilder.Query = $"projectId={transmittalUri.BentleyConnectKey}&packageId={transmittalUri.Id}&containerType={packageType}&itemId={itemId}&navigatingFrom={navigatingFrom}";

            logScope.Log("NavigateToPdfMarkup. Starting url {0}", uriBuilder);

            Process.Start(uriBuilder.Uri.AbsoluteUri);
        }

        public void OpenManageExternalsSupplyChain(ILogContext logScope, int projectId)
        {
            // The link is the supply-chain portal URL followed by /external-links/ and the
            // project's service key.
            var uriBuilderSupplyChain = $"{m_connection.SupplyChainPortalUrl}/external-links/{GetExistingBcProjectId(projectId)}";

            logScope.Log("OpenManageExternalsSupplyChain. Starting supply chain url {0}", uriBuilderSupplyChain);

            Process.Start(uriBuilderSupplyChain);
        }

        #endregion

        #region Profiling

        /// <summary>
        /// The action is a struct, but Stopwatch and List are reference types. Copies read from the
        /// dictionary therefore share the same timer and milestone list, which lets Finish and
        /// milestone calls affect the stored action.
        /// </summary>
        [DebuggerDisplay("{ToString()}")]
        internal struct ProfilingAction
        {
            internal string Name;

            internal ProfilingAction(string name) : this()
            {
                Name = name;
                Stopwatch = new Stopwatch();
                Milestones = new List<Tuple<string, TimeSpan>>();
                Stopwatch.Start();
            }

            internal Stopwatch Stopwatch { get; private set; }

            internal List<Tuple<string, TimeSpan>> Milestones { get; private set; }

            public override string ToString()
            {
                var result = new StringBuilder();

                // The total shows the Minutes and Seconds components of the elapsed time. For
                // example, 2 min 7 s prints as "2:07".
                result.AppendFormat("[{0}] took total {1}:{2:00}", Name, Stopwatch.Elapsed.Minutes, Stopwatch.Elapsed.Seconds);

                var lastMilestone = TimeSpan.Zero;
                // Milestones store cumulative elapsed times, and each one is printed as the gap
                // from the previous one. For example, milestones at 3 s and 5 s print as 3 s and 2
                // s.
                foreach (var milestone in Milestones)
                {
                    result.AppendFormat("; {0} - {1}", milestone.Item1, milestone.Item2 - lastMilestone);
                    lastMilestone = milestone.Item2;
                }

                // The "remaining" part appears only after at least one milestone with nonzero
                // time. It is the total elapsed time minus the last milestone.
                if (lastMilestone.Ticks > 0)
                {
                    result.AppendFormat("; remaining - {0}", Stopwatch.Elapsed - lastMilestone);
                }

                return result.ToString();
            }
        }

        /// <summary>
        /// This dictionary is shared by every instance and holds only the actions that have been
        /// started but not yet finished.
        /// </summary>
        private static readonly Dictionary<Guid, ProfilingAction> s_profilerActions = new Dictionary<Guid, ProfilingAction>();

        public static Guid StartProfilingAction(string name)
        {
            // A fresh GUID per start means two actions with the same name never collide.
            var id = Guid.NewGuid();
            s_profilerActions.Add(id, new ProfilingAction(name));
            return id;
        }

        public static long FinishProfilingAction(Guid actionId)
        {
            // An unknown or already finished id returns 0 rather than throwing.
            if (!s_profilerActions.ContainsKey(actionId))
            {
                return 0;
            }
            var action = s_profilerActions[actionId];
            action.Stopwatch.Stop();

            // The action is removed, so finishing the same id again returns 0.
            s_profilerActions.Remove(actionId);
            return action.Stopwatch.ElapsedMilliseconds;
        }

        public static void SetProfilingActionMilestone(string milestoneName)
        {
            // A milestone is added to every running action, not to a single one, using each
            // action's own elapsed time.
            foreach (var prefKvp in s_profilerActions)
            {
                prefKvp.Value.Milestones.Add(new Tuple<string, TimeSpan>(milestoneName, prefKvp.Value.Stopwatch.Elapsed));
            }
        }

        #endregion
    }
}
