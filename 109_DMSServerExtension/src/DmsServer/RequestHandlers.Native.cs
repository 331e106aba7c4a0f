// The halves of the request handlers and their buffers whose bodies were native: searches over the DMS server API's
// buffers of folders (projects) and documents, and over the data source's tables for the other classes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>How the server compares a criterion of a search.</summary>
    public enum DmsCriteriaType
    {
        /// <summary>
        /// The numeric values reach the criteria buffer unchanged through the (int)type cast in
        /// AddJoinCriteria, so renumbering these members changes what the server receives.
        /// </summary>
        V5Equals = 0,
        V5EqualsListMatch = 1,
        V5Like = 2,
    }

    public partial class DefaultRequestHandler
    {
        /// <summary>The instance ids that the criteria name at their top level (null where they name none).</summary>
        protected static List<string> InstanceIdsOf(WhereCriteria whereCriteria)
        {
            // The list stays null until some top-level entry yields ids, so callers can tell "no
            // id criterion" (null) from a criterion that names ids. An entry that yields an empty
            // array still creates the list, which then stays empty. Example: entries giving ["a"]
            // and ["b","c"] produce ["a","b","c"].
            List<string> ids = null;
            // A null criteria object skips the loop, so the result is null.
            for (int i = 0; null != whereCriteria && i < whereCriteria.Count; i++)
            {
                string[] found = ExtractInstanceIdsFromExpression(whereCriteria[i]);
                if (null != found)
                    (ids ?? (ids = new List<string>())).AddRange(found);
            }
            return ids;
        }

        /// <summary>Whether an instance passes the criteria's property expressions (related and id criteria are left to the caller).</summary>
        internal static bool PassesCriteria(IECInstance instance, WhereCriteria whereCriteria)
        {
            // The result starts at true, so empty or null criteria, or criteria whose entries are
            // all skipped, let every instance pass.
            bool result = true;
            for (int i = 0; null != whereCriteria && i < whereCriteria.Count; i++)
            {
                Expression expression = whereCriteria[i] as Expression;
                // Skipped entries leave the running result untouched: non-expressions such as
                // related criteria, id expressions, and properties the instance's class does not
                // define.
                if (null == expression || IsInstanceIdExpression(expression) || null == instance.ClassDefinition[expression.LeftSideString])
                    continue;
                bool passes = Passes(instance.GetAsString(expression.LeftSideString), expression);
                // The entries fold strictly from left to right with no precedence. A AND B OR C is
                // computed as ((A && B) || C). With A true, B false and C true, the result goes
                // true, then false, then true. The operator read at index i is the one before that
                // entry, even when the entry before it was skipped.
                result = i > 0 && LogicalOperator.OR == whereCriteria.GetLogicalOperatorBefore(i) ? result || passes : result && passes;
            }
            return result;
        }

        /// <summary>
        /// The comparison order starts as a case-insensitive ordinal string compare. It is replaced
        /// by a numeric compare when both sides parse as invariant-culture doubles, otherwise by a
        /// GUID compare when both parse as GUIDs. Example: "10" against "9" orders below as strings
        /// but above as numbers, so GT holds.
        /// </summary>
        private static bool Passes(string value, Expression expression)
        {
            string right = expression.RightSideString;
            // string.Compare sorts a null value below any non-null string, so a missing value is
            // LT any non-null right side unless the parses below take over.
            int order = string.Compare(value, right, StringComparison.OrdinalIgnoreCase);
            double l, r;
            Guid lg, rg;
            // NumberStyles.Float accepts signs, decimals and exponents such as "1e3", but not
            // thousands separators, so "1,000" falls through to the GUID or string order.
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out l) && double.TryParse(right, NumberStyles.Float, CultureInfo.InvariantCulture, out r))
                order = l.CompareTo(r);
            else if (Guid.TryParse(value, out lg) && Guid.TryParse(right, out rg))
                order = lg.CompareTo(rg);
            switch (expression.Operator)
            {
                case RelationalOperator.EQ: return 0 == order;
                case RelationalOperator.NE: return 0 != order;
                case RelationalOperator.LT: return order < 0;
                case RelationalOperator.LE: return order <= 0;
                case RelationalOperator.GT: return order > 0;
                case RelationalOperator.GE: return order >= 0;
                // ISNULL and ISNOTNULL treat an empty string the same as a null value.
                case RelationalOperator.ISNULL: return string.IsNullOrEmpty(value);
                case RelationalOperator.ISNOTNULL: return !string.IsNullOrEmpty(value);
                // IN needs RightSide to be a string array; any other right side is treated as an
                // empty list and fails. The match is exact and case-sensitive, unlike the other
                // comparisons.
                case RelationalOperator.IN: return Array.IndexOf(expression.RightSide as string[] ?? new string[0], value) >= 0;
                case RelationalOperator.LIKE:
                case RelationalOperator.MatchesSimpleExpression:
                    // The pattern is escaped first, and Regex.Escape leaves % and _ alone but
                    // turns * and ? into \* and \?. Those four are then mapped to .* or a single
                    // dot, and the result is anchored at both ends. Example: "Doc%_v?" becomes
                    // "^Doc.*.v.$", matched without regard to case.
                    return System.Text.RegularExpressions.Regex.IsMatch(value ?? "", "^" + System.Text.RegularExpressions.Regex.Escape(right ?? "").Replace("%", ".*").Replace("\\*", ".*").Replace("_", ".").Replace("\\?", ".") + "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                case RelationalOperator.MatchesSearchPhrase:
                    // A search phrase passes when it occurs anywhere in the value, ignoring case.
                    // An empty or null phrase matches every value.
                    return (value ?? "").IndexOf(right ?? "", StringComparison.OrdinalIgnoreCase) >= 0;
                default:
                    // Any operator not listed makes the expression fail.
                    return false;
            }
        }
    }

    public partial class DmsBufferRequestHandler
    {
        /// <summary>
        /// The filter of the class's table: the instance ids in the class's key column, and for each resolved join the
        /// related instances' ids in the column that the relationship's constraint names.
        /// </summary>
        protected unsafe string TableFilter(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            // The filter is a run of "column=values;" segments. Example: key column 1 and ids
            // ["5","7"] give "1=5,7;", and a join adds one more segment of the same shape.
            StringBuilder filter = new StringBuilder();
            bool isGuid = false;
            // A key column of zero or below leaves the id criterion out of the filter. A non-null
            // but empty id list still adds a segment with no values, such as "1=;".
            int keyColumn = ClassCustomAttributeCache.GetCachedClass(m_classInfo).GetColumnId(&isGuid);
            List<string> ids = InstanceIdsOf(whereCriteria);
            if (null != ids && keyColumn > 0)
                filter.AppendFormat(CultureInfo.InvariantCulture, "{0}={1};", keyColumn, string.Join(",", ids));
            // Null joins are treated as no joins.
            foreach (KeyValuePair<JoinRelationId, ArrayListDataSupplier> join in pResolvedJoins ?? new Dictionary<JoinRelationId, ArrayListDataSupplier>())
            {
                // The key's text comes from JoinRelationId.ToString, so element 0 is the
                // relationship's name and element 1 is the direction as an integer.
                string[] names = join.Key.ToString().Split('|');
                // A missing schema, or a name that is not a relationship class in it, drops that
                // join from the filter.
                IECRelationshipClass relationship = m_requestData.Schema?[names[0]] as IECRelationshipClass;
                if (null == relationship)
                    continue;
                // The direction text is always the integer written by ToString, so this parse
                // matches that format.
                RelatedInstanceDirection direction = (RelatedInstanceDirection)int.Parse(names[1], CultureInfo.InvariantCulture);
                int column = ClassCustomAttributeCache.GetCachedRelatedClassColumnId(new RelatedClassSpecifier(relationship, direction, null), &isGuid);
                // StringBuilder.Replace runs over the whole builder, turning every '|' in the text
                // so far into ','. This is what turns GetJoinInstanceArray's separators into the
                // comma lists the filter uses. A column of zero or below drops the join.
                if (column > 0)
                    filter.AppendFormat(CultureInfo.InvariantCulture, "{0}={1};", column, GetJoinInstanceArray(join.Value) ?? "").Replace('|', ',');
            }
            return filter.ToString();
        }

        /// <summary>The rows of the class's table in the data source that the criteria and joins select.</summary>
        protected unsafe _DMSBUFFER* LoadTableFromQuery(string table, WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            // Every table-backed load below goes through here, so the filter built by TableFilter
            // is the only restriction the server applies. Property criteria are not part of it.
            return Module1.aaApi_SelectTableFiltered(table, TableFilter(whereCriteria, pResolvedJoins));
        }

        /// <summary>
        /// The class's own name serves as the table name.
        /// </summary>
        protected unsafe _DMSBUFFER* LoadGeneralBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) =>
            LoadTableFromQuery(m_classInfo.Name, whereCriteria, pResolvedJoins);

        /// <summary>The states of a workflow (joined through WorkflowStates); null without that join.</summary>
        protected unsafe _DMSBUFFER* LoadStatesFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            // pResolvedJoins must not be null here, since it is enumerated without a check. Any
            // join whose text begins with "WorkflowStates|" qualifies, whatever its direction.
            foreach (JoinRelationId join in pResolvedJoins.Keys)
            {
                if (join.ToString().StartsWith("WorkflowStates|", StringComparison.Ordinal))
                    return LoadTableFromQuery("DMSState", whereCriteria, pResolvedJoins);
            }
            // Without such a join no table is read, and the caller receives a null buffer.
            return null;
        }

        /// <summary>
        /// Like LoadGeneralBufferFromQuery, each of these reads one fixed table, filtered only by
        /// ids and joins.
        /// </summary>
        protected unsafe _DMSBUFFER* LoadViewBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) => LoadTableFromQuery("DMSView", whereCriteria, pResolvedJoins);
        protected unsafe _DMSBUFFER* LoadSavedQueryBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) => LoadTableFromQuery("DMSSavedQuery", whereCriteria, pResolvedJoins);
        protected unsafe _DMSBUFFER* LoadCustomLinkBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) => LoadTableFromQuery("DMSCustomLink", whereCriteria, pResolvedJoins);

        /// <summary>
        /// The custom folders that the criteria select: by id ("P_&lt;number&gt;" a personal one, "G_&lt;number&gt;" a global
        /// one, each number in its own scope; an id of another form selects none), and by the properties that they compare,
        /// each of which must be equal (a parent, a number and its scope).
        /// </summary>
        protected unsafe _DMSBUFFER* LoadCustomFolderBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            // The filter starts from TableFilter's id and join segments. Equality criteria on
            // properties that have a positive column id are appended to it.
            StringBuilder filter = new StringBuilder(TableFilter(whereCriteria, pResolvedJoins));
            for (int i = 0; null != whereCriteria && i < whereCriteria.Count; i++)
            {
                Expression expression = whereCriteria[i] as Expression;
                // Only EQ expressions on properties of this class count. Id expressions and every
                // other operator give a null property and add nothing.
                IECProperty property = null == expression || IsInstanceIdExpression(expression) || RelationalOperator.EQ != expression.Operator ? null : m_classInfo[expression.LeftSideString];
                int column = null == property ? 0 : new ClassCustomAttributeCache.CachedProperty(ClassCustomAttributeCache.GetCachedClass(m_classInfo), property).ColumnId;
                if (column > 0)
                    filter.AppendFormat(CultureInfo.InvariantCulture, "{0}={1};", column, Bentley.ECObjects.ECObjects.BooleanType == property.Type ? (Convert.ToBoolean(expression.RightSideString) ? "1" : "0") : expression.RightSideString);
            }
            // Without an id criterion, the one filter built so far selects the rows.
            List<string> ids = InstanceIdsOf(whereCriteria);
            if (null == ids)
                return Module1.aaApi_SelectTableFiltered("DMSCustomFolder", filter.ToString());
            // the personal folders' numbers or the global folders' ones (two filters, either of which a row passes)
            List<string> scopes = new List<string>();
            // The filter built so far is repeated as the prefix of both alternatives. Example: ids
            // ["P_3","G_4","9"] give "<filter>2=3;6=0;|<filter>2=4;6=1;", and "9" matches neither
            // scope. A scope with no ids still gets its alternative, with an empty list.
            foreach (string scope in new[] { "P", "G" })
            {
                // The regular expression admits only digits after the two-character prefix, so
                // Substring(2) leaves a plain number.
                List<string> numbers = ids.FindAll(id => Regex.IsMatch(id, "^" + scope + "_[0-9]+$")).ConvertAll(id => id.Substring(2));
                scopes.Add(string.Format(CultureInfo.InvariantCulture, "{0}2={1};6={2};", filter, string.Join(",", numbers), "G" == scope ? 1 : 0));
            }
            return Module1.aaApi_SelectTableFiltered("DMSCustomFolder", string.Join("|", scopes));
        }

        /// <summary>What a custom folder (its number and scope) lists in a column of its row: 9 the folders' ids, 10 the documents' keys.</summary>
        protected unsafe List<string> CustomFolderItems(bool isGlobal, int number, int column)
        {
            List<string> items = new List<string>();
            // Every row with that number and scope is read, and the lists from all of them are
            // concatenated in row order.
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("DMSCustomFolder", string.Format(CultureInfo.InvariantCulture, "2={0};6={1}", number, isGlobal ? 1 : 0));
            try
            {
                // Empty entries are dropped, so trailing or doubled commas add no items. Duplicate
                // entries are kept.
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(rows); i++)
                    items.AddRange(new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, column, i)).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            }
            finally
            {
                // The buffer is freed in finally, so an exception while reading still releases it.
                Module1.aaApi_DmsDataBufferFree(rows);
            }
            return items;
        }

        protected unsafe _DMSBUFFER* LoadWebViewerBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) => LoadTableFromQuery("DMSViewer", whereCriteria, pResolvedJoins);
        protected unsafe _DMSBUFFER* LoadInterfacesBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) => LoadTableFromQuery("DMSInterface", whereCriteria, pResolvedJoins);

        /// <summary>The GUI fields (of the environment joined): the table's rows as instances.</summary>
        protected unsafe ArrayListDataSupplier LoadGuiFieldFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            // TableToContainerData frees the buffer after conversion, so no caller sees it.
            return TableToContainerData(whereCriteria, LoadTableFromQuery("DMSGuiField", whereCriteria, pResolvedJoins));
        }

        /// <summary>The values a GUI field offers (of the field joined).</summary>
        protected unsafe ArrayListDataSupplier LoadGuiFieldValueListFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            return TableToContainerData(whereCriteria, LoadTableFromQuery("DMSGuiFieldValue", whereCriteria, pResolvedJoins));
        }

        /// <summary>
        /// This method owns the buffer it is given and always frees it, so the buffer must not be
        /// used after the call. The total from the conversion is discarded.
        /// </summary>
        private unsafe ArrayListDataSupplier TableToContainerData(WhereCriteria whereCriteria, _DMSBUFFER* buffer)
        {
            try
            {
                int total = 0;
                // A null conversion result becomes an empty container, so callers never receive
                // null.
                return BufferToContainerData(whereCriteria, buffer, ref total) ?? new ArrayListDataSupplier(0);
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(buffer);
            }
        }

        /// <summary>The view that a saved query shows its results in: column 4 of its row (0 where it has none).</summary>
        public static unsafe int GetSavedQueryViewID(DMSSession dmsSession, int savedQueryId)
        {
            // The row is selected by column 1 equal to the saved query's id.
            _DMSBUFFER* buffer = Module1.aaApi_SelectTableFiltered("DMSSavedQuery", "1=" + savedQueryId.ToString(CultureInfo.InvariantCulture));
            try
            {
                // With no matching row the result is 0. Otherwise it is column 4 of the first row.
                return Module1.aaApi_DmsDataBufferGetCount(buffer) > 0 ? Module1.aaApi_DmsDataBufferGetNumericProperty(buffer, 4, 0) : 0;
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(buffer);
            }
        }
    }

    public partial class JoinRelationId
    {
        /// <summary>"relationship|direction", as the table filters read it.</summary>
        public override string ToString() => relClass + "|" + ((int)direction).ToString(CultureInfo.InvariantCulture);
    }

    public partial class FolderRequestHandler
    {
        /// <summary>A new folder's template is asked for by the id -1.</summary>
        private bool IsTemplateRequested(WhereCriteria whereCriteria)
        {
            // Only exactly one id equal to "-1" counts. Example: ["-1","5"] is not a template
            // request.
            List<string> ids = InstanceIdsOf(whereCriteria);
            return null != ids && 1 == ids.Count && "-1" == ids[0];
        }

        /// <summary>The folders a saved query lists (column 7 of its row: their ids, separated by commas).</summary>
        private unsafe DmsFindItemBuffer LoadFromSavedQuery(Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount)
        {
            List<int> folders = new List<int>();
            // The indexer throws when the SQueryFolders join is absent, so callers must have
            // resolved it. The joined ids' '|' separators become commas below. Example: "3|8"
            // gives the filter "1=3,8".
            string savedQueries = GetJoinInstanceArray(pResolvedJoins[new JoinRelationId("SQueryFolders", RelatedInstanceDirection.Reverse)]) ?? "";
            _DMSBUFFER* queries = Module1.aaApi_SelectTableFiltered("DMSSavedQuery", "1=" + savedQueries.Replace('|', ','));
            try
            {
                // Every selected saved query contributes, in row order. Entries that do not parse
                // as integers, including empty ones, are skipped, and duplicates are kept.
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(queries); i++)
                    foreach (string id in new string(Module1.aaApi_DmsDataBufferGetStringProperty(queries, 7, i)).Split(','))
                    {
                        int folderId;
                        if (int.TryParse(id, out folderId))
                            folders.Add(folderId);
                    }
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(queries);
            }
            // The count is taken before FindItems, which receives no ids and so keeps every
            // folder.
            pTotalCount = folders.Count;
            return FindItems(folders, null);
        }

        /// <summary>
        /// The folders that the custom folder related through CustomFolderFolders lists, or whose properties meet the
        /// criteria (below the parent folder joined, where there is one); null where the criteria name no property, which
        /// the folder query answers.
        /// </summary>
        private unsafe DmsFindItemBuffer ExecuteFolderSearch(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins)
        {
            bool isGlobal;
            int customFolder;
            // When the criteria relate a custom folder, its listed folder ids answer the search
            // and no property matching is done. int.Parse throws on an entry that is not an
            // integer.
            if (GetRelatedCustomFolderQueryInstanceId(whereCriteria, new JoinRelationId("CustomFolderFolders", RelatedInstanceDirection.Backward), &isGlobal, &customFolder))
                return FindItems(CustomFolderItems(isGlobal, customFolder, 9).ConvertAll(id => int.Parse(id, CultureInfo.InvariantCulture)), InstanceIdsOf(whereCriteria));
            bool hasPropertyCriteria = false;
            // Related criteria do not count as property criteria. Only expressions other than id
            // expressions do.
            for (int i = 0; null != whereCriteria && i < whereCriteria.Count; i++)
                hasPropertyCriteria |= whereCriteria[i] is Expression && !IsInstanceIdExpression(whereCriteria[i]);
            if (!hasPropertyCriteria)
                return null;
            ArrayListDataSupplier parent;
            // Without a FolderParent join, -1 is passed as the parent argument to the project
            // buffer select.
            int parentId = pResolvedJoins.TryGetValue(new JoinRelationId("FolderParent", RelatedInstanceDirection.Forward), out parent) ? GetJoinInstanceID(parent) : -1;
            List<int> folders = new List<int>();
            _DMSBUFFER* all = Module1.aaApi_SelectProjectDataBuffer(parentId, 0);
            try
            {
                int count = Module1.aaApi_DmsDataBufferGetCount(all);
                DmsBuffer rows = new DmsBuffer(m_dmsSession.Handle, all, false);
                for (int i = 0; i < count; i++)
                {
                    // All properties are loaded, rather than the request's selection, so that
                    // PassesCriteria can read any property the criteria name.
                    IECInstance candidate = InstanceBuilder.CreateInstance(m_connection, m_dmsSession, rows, i, m_classInfo, AllProperties(), null, LoadModifiers.None);
                    if (PassesCriteria(candidate, whereCriteria))
                        folders.Add(Module1.aaApi_DmsDataBufferGetNumericProperty(all, DmsColumns.Id, i));
                }
            }
            finally
            {
                // The project buffer is freed in finally. The DmsBuffer wrapper is not what
                // releases it here.
                Module1.aaApi_DmsDataBufferFree(all);
            }
            // When an id criterion is present, the matches are further restricted to those ids.
            return FindItems(folders, InstanceIdsOf(whereCriteria));
        }

        private SelectCriteria AllProperties() => new SelectCriteria { SelectAllProperties = true };

        /// <summary>An item find's result over the folders given (restricted to the ids given, where there are any).</summary>
        private unsafe DmsFindItemBuffer FindItems(List<int> folders, List<string> ids)
        {
            // The list passed in is changed in place. Ids compare as invariant-culture text.
            // Example: folders [3,8] with ids ["8"] leave [8]. An empty id list removes every
            // folder.
            if (null != ids)
                folders.RemoveAll(f => !ids.Contains(f.ToString(CultureInfo.InvariantCulture)));
            // The result structures come from the native allocator, not the managed heap. They are
            // handed to WrappedFindItemsData.Create along with the property references.
            _FINDDOC_RESULTS* results = (_FINDDOC_RESULTS*)new_delete.operator_new((uint)sizeof(_FINDDOC_RESULTS));
            results->ulCount = (uint)folders.Count;
            // Math.Max(1, …) keeps the array allocation non-empty even when no folder is left,
            // while ulCount still records zero.
            results->pResults = (_FINDDOC_RESULT*)new_delete.operator_new((uint)(sizeof(_FINDDOC_RESULT) * Math.Max(1, folders.Count)));
            for (int i = 0; i < folders.Count; i++)
            {
                // Each folder fills both its project id and its item id, and gets its own buffer
                // of that one folder, read at row 0.
                results->pResults[i].lProjectId = folders[i];
                results->pResults[i].lItemId = folders[i];
                results->pResults[i].hBuffer = Module1.aaApi_SelectProjectDataBuffer(0, folders[i]);
                results->pResults[i].iRow = 0;
            }
            int[] columns = { DmsColumns.Id, DmsColumns.Name, DmsColumns.Description, DmsColumns.ParentId, DmsColumns.ProjectGuid, 4, 7, 21 };
            // Every listed column becomes a property reference with the same item type. The count
            // passed on is the array's length, so the two stay matched.
            _ItemPropertyReference* references = (_ItemPropertyReference*)new_delete.operator_new((uint)(sizeof(_ItemPropertyReference) * columns.Length));
            for (int i = 0; i < columns.Length; i++)
                references[i] = new _ItemPropertyReference { lItemType = 18, lPropertyId = columns[i] };
            return new DmsFindItemBuffer(m_dmsSession.Handle, WrappedFindItemsData.Create(results, references, columns.Length));
        }

        /// <summary>The found folders as instances, with their join data.</summary>
        private unsafe ArrayListDataSupplier FindItemResultsToResultArray(WhereCriteria whereCriteria, _FINDDOC_RESULTS* results, _ItemPropertyReference* columns, uint columnCount,
            DmsFindItemBuffer buffer, ref int pTotalCount, IExtendedParameters requestCache)
        {
            // A null result set counts as zero rows.
            int count = null == results ? 0 : (int)results->ulCount;
            // A limit of zero or below means no limit. Example: 50 found with LimitTo 20 builds 20
            // instances.
            int limit = m_requestData.LimitTo > 0 ? Math.Min(count, m_requestData.LimitTo) : count;
            // pTotalCount is written only when rows are cut off (50 in that example). Otherwise
            // the caller's value is left as it was.
            if (limit < count)
                pTotalCount = count;
            ArrayListDataSupplier container = new ArrayListDataSupplier(limit);
            for (int i = 0; i < limit; i++)
                container.Add(InstanceBuilder.CreateInstance(m_connection, m_dmsSession, buffer, i, m_classInfo, m_selectCriteria, m_requestData.OperationContextData, m_requestData.Modifiers));
            // Join data is filled after all the instances exist, over the same buffer and the same
            // container.
            SelectJoinData(whereCriteria, buffer, container, requestCache);
            return container;
        }

        /// <summary>The folders below the parent joined (FolderParent), or those the ids name, from the server's project buffer.</summary>
        private unsafe ArrayListDataSupplier ExecuteFolderQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            ArrayListDataSupplier parent;
            List<string> ids = InstanceIdsOf(whereCriteria);
            ArrayListDataSupplier results = new ArrayListDataSupplier();
            if (pResolvedJoins.TryGetValue(new JoinRelationId("FolderParent", RelatedInstanceDirection.Forward), out parent))
            {
                // A negative parent id is sent as 0.
                int parentId = GetJoinInstanceID(parent);
                *hResultSet = Module1.aaApi_SelectProjectDataBuffer(parentId < 0 ? 0 : parentId, 0);
                // This result set is handed out through hResultSet and is not freed here. The
                // total that the conversion reports counts children before the id filter below.
                ArrayListDataSupplier children = BufferToContainerData(whereCriteria, *hResultSet, ref pTotalCount);
                if (null != children)
                    foreach (IECInstance child in children)
                        if (null == ids || ids.Contains(child.InstanceId))
                            results.Add(child);
                return results;
            }
            if (null == ids)
            {
                *hResultSet = Module1.aaApi_SelectProjectDataBuffer(-1, 0);
                // Without a parent or ids, every folder the -1 select returns is converted, and
                // its buffer is handed out.
                return BufferToContainerData(whereCriteria, *hResultSet, ref pTotalCount) ?? results;
            }
            // In the id path, hResultSet and pTotalCount are left unset. Each id reads its own
            // buffer, which is freed at once, and ids that do not parse as integers are skipped.
            foreach (string id in ids)
            {
                int folderId;
                if (!int.TryParse(id, out folderId))
                    continue;
                _DMSBUFFER* one = Module1.aaApi_SelectProjectDataBuffer(0, folderId);
                try
                {
                    int total = 0;
                    ArrayListDataSupplier found = BufferToContainerData(whereCriteria, one, ref total);
                    if (null != found)
                        results.AddRange(found);
                }
                finally
                {
                    Module1.aaApi_DmsDataBufferFree(one);
                }
            }
            return results;
        }
    }

    public partial class DocumentRequestHandler
    {
        /// <summary>A template for a new document, the documents of a saved query, or a search of the documents.</summary>
        protected override unsafe ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            List<string> ids = InstanceIdsOf(whereCriteria);
            // A single id ending in "_-1", such as "12_-1", asks for a new document's template,
            // and no search runs.
            if (null != ids && 1 == ids.Count && ids[0].EndsWith("_-1", StringComparison.Ordinal))
                return PrepareDocumentTemplate(whereCriteria, pResolvedJoins);
            // One request cache is created per call and shared by the query and by ProcessResults.
            IExtendedParameters requestCache = ExtendedParameters.Create();
            ArrayListDataSupplier results = pResolvedJoins.ContainsKey(new JoinRelationId("SQueryDocuments", RelatedInstanceDirection.Reverse))
                ? LoadDocumentsFromSavedQuery(whereCriteria, pResolvedJoins, ref pTotalCount, requestCache)
                : ExecuteDocumentQuery(whereCriteria, ref pTotalCount, requestCache);
            // A null query result is passed through as null, so ProcessResults only sees real
            // results.
            return null == results ? null : ProcessResults(results, requestCache);
        }

        /// <summary>
        /// Searches the documents: those of the folder joined through DocumentParent (else of every folder), with the ids
        /// given (or the documents that the set members joined through MemberDocument name, that hold the components joined
        /// through DocumentIndexedComponents, or that the custom folder related through CustomFolderDocuments lists), whose
        /// properties meet the criteria.
        /// </summary>
        protected unsafe DmsFindDocBuffer ExecuteDocumentSearch(WhereCriteria whereCriteria, ref int pTotalCount, IExtendedParameters requestCache)
        {
            // Joins are resolved here from the criteria, not taken from the caller.
            Dictionary<JoinRelationId, ArrayListDataSupplier> joins = ResolveJoins(whereCriteria);
            ArrayListDataSupplier parent;
            int projectId = -1;
            if (joins.TryGetValue(new JoinRelationId("DocumentParent", RelatedInstanceDirection.Forward), out parent))
            {
                projectId = GetJoinInstanceID(parent);
                // A DocumentParent join whose id is zero or below ends the search with null.
                // Without the join, projectId stays -1, and the folder checks below let every
                // folder through.
                if (projectId <= 0)
                    return null;
            }
            List<int[]> keys = new List<int[]>();
            List<string> ids = InstanceIdsOf(whereCriteria);
            ArrayListDataSupplier members;
            // When the criteria relate MemberDocument but the join resolved nothing, members is
            // null and no keys are added, so the find ends up with no rows.
            if (joins.TryGetValue(new JoinRelationId("MemberDocument", RelatedInstanceDirection.Backward), out members) || IsRelatedThrough(whereCriteria, "MemberDocument"))
            {
                foreach (IECInstance member in null == members ? new IECInstance[0] : members.Items)
                    if (projectId < 0 || projectId == member["ProjectID"].IntValue)
                        keys.Add(new[] { member["ProjectID"].IntValue, member["DocumentID"].IntValue });
            }
            else if (null != (ids = RelatedDocumentKeys(whereCriteria, joins) ?? ids))
            {
                foreach (string id in ids)
                {
                    int folderId, documentId;
                    try
                    {
                        DmsUtilities.ParseDocumentKey(id, out folderId, out documentId);
                    }
                    catch (Exception)
                    {
                        // A key that ParseDocumentKey rejects with an exception is skipped rather
                        // than ending the search.
                        continue;
                    }
                    if (projectId < 0 || projectId == folderId)
                        keys.Add(new[] { folderId, documentId });
                }
            }
            else
                keys.Add(new[] { projectId, 0 });
            DmsFindDocBuffer find = new DmsFindDocBuffer(ref m_requestData, m_classInfo, m_selectCriteria, whereCriteria, requestCache, false);
            foreach (int[] key in keys)
                find.AddFound(Module1.aaApi_SelectDocumentDataBuffer(key[0], key[1]));
            pTotalCount = find.GetTotalCount();
            return find;
        }

        /// <summary>
        /// The keys of the documents that the custom folder related through CustomFolderDocuments lists, or that hold the
        /// components joined through DocumentIndexedComponents; null where the criteria relate neither.
        /// </summary>
        private unsafe List<string> RelatedDocumentKeys(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> joins)
        {
            ArrayListDataSupplier components;
            bool isGlobal;
            int customFolder, classId, odsInstanceId;
            // A related custom folder takes precedence. Its column lists document keys as text.
            if (GetRelatedCustomFolderQueryInstanceId(whereCriteria, new JoinRelationId("CustomFolderDocuments", RelatedInstanceDirection.Backward), &isGlobal, &customFolder))
                return CustomFolderItems(isGlobal, customFolder, 10);
            // Returning null here tells ExecuteDocumentSearch to fall back to the criteria's ids.
            if (!joins.TryGetValue(new JoinRelationId("DocumentIndexedComponents", RelatedInstanceDirection.Forward), out components) && !IsRelatedThrough(whereCriteria, "DocumentIndexedComponents"))
                return null;
            // When the relationship is named but the join resolved nothing, the list stays empty
            // rather than null, so the search then finds no documents.
            List<string> keys = new List<string>();
            foreach (IECInstance component in null == components ? new IECInstance[0] : components.Items)
                if (ODSApi.TryParseInstanceKey(component, out classId, out odsInstanceId))
                    foreach (OdsRelatedDocuments related in ODSApi.GetRelatedDocuments(m_connection, classId, odsInstanceId))
                        keys.AddRange(related.documentIds);
            return keys;
        }

        /// <summary>Whether the criteria relate the instances through the relationship named.</summary>
        private static bool IsRelatedThrough(WhereCriteria whereCriteria, string relationshipName)
        {
            // whereCriteria must not be null. Entries that are not related criteria give a null
            // name and never match. The name comparison is exact and case-sensitive.
            for (int i = 0; i < whereCriteria.Count; i++)
                if ((whereCriteria[i] as RelatedCriterion)?.RelatedClassSpecifier.RelationshipClass.Name == relationshipName)
                    return true;
            return false;
        }

        /// <summary>The documents a saved query lists (column 5 of its row: their keys, separated by commas).</summary>
        protected unsafe DmsFindDocBuffer LoadFromSavedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins, ref int pTotalCount, IExtendedParameters requestCache)
        {
            // The SQueryDocuments join must be present, or the indexer throws. The '|' separators
            // of its ids become commas in the filter.
            string savedQueries = GetJoinInstanceArray(resolvedJoins[new JoinRelationId("SQueryDocuments", RelatedInstanceDirection.Reverse)]) ?? "";
            DmsFindDocBuffer find = new DmsFindDocBuffer(ref m_requestData, m_classInfo, m_selectCriteria, whereCriteria, requestCache, true);
            _DMSBUFFER* queries = Module1.aaApi_SelectTableFiltered("DMSSavedQuery", "1=" + savedQueries.Replace('|', ','));
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(queries); i++)
                    foreach (string key in new string(Module1.aaApi_DmsDataBufferGetStringProperty(queries, 5, i)).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        int folderId, documentId;
                        // Unlike ExecuteDocumentSearch, nothing here catches an exception from
                        // ParseDocumentKey, so one leaves the method after finally frees the
                        // queries buffer.
                        DmsUtilities.ParseDocumentKey(key, out folderId, out documentId);
                        // The document buffers belong to the find from here on. Only the queries
                        // buffer is freed in this method.
                        find.AddFound(Module1.aaApi_SelectDocumentDataBuffer(folderId, documentId));
                    }
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(queries);
            }
            pTotalCount = find.GetTotalCount();
            return find;
        }

        /// <summary>Adds a criterion of a join to a criteria buffer: the join's property compared with the values given.</summary>
        private unsafe void AddJoinCriteria(DmsCriteriaBuffer criteriaBuf, int orGroupIndex, RelatedCriterion relatedCriterion, bool isAnd, string propertyName, string values, DmsCriteriaType type)
        {
            // fixed pins the three strings while the buffer call holds their pointers. A null
            // string yields a null pointer. When propertyName is null, the values text is passed
            // as the last argument, and otherwise the property name is.
            fixed (char* relationship = relatedCriterion.RelatedClassSpecifier.RelationshipClass.Name)
            fixed (char* property = propertyName)
            fixed (char* text = values)
                criteriaBuf.AddCriterion(orGroupIndex, 0, null, relationship, isAnd ? 0 : 1, 0, (int)type, null == propertyName ? text : property);
        }
    }

    public unsafe partial class DmsFindDocBuffer
    {
        /// <summary>
        /// A pending row stores its buffer's index in this list, so indices stay valid only until
        /// EnsurePendingInstances frees every buffer and clears the list.
        /// </summary>
        private readonly List<IntPtr> m_foundBuffers = new List<IntPtr>();

        /// <summary>Takes the rows of a document buffer as found rows (kept pending until the results are asked for).</summary>
        internal void AddFound(_DMSBUFFER* buffer)
        {
            // A buffer is kept even when it has no rows, so it is still freed later with the
            // others.
            m_foundBuffers.Add((IntPtr)buffer);
            int count = Module1.aaApi_DmsDataBufferGetCount(buffer);
            for (int row = 0; row < count; row++)
            {
                // The argument counts rows, and the reserve doubles it into ints. For the columns
                // array, dwSize/2+1 rows means dwSize+2 ints, which is room for one more pair.
                // Example: dwSize 6 reserves 8.
                ReservePendingRows(m_pendingRowColumns, m_pendingRowColumns->dwSize / 2 + 1);
                ReservePendingRows(m_pendingRowOffsets, m_pendingRowOffsets->dwSize + 1);
                // Each pending row is a pair in the columns array, its buffer's index and then its
                // row. The offsets array records the row alone.
                m_pendingRowColumns->pData[m_pendingRowColumns->dwSize++] = m_foundBuffers.Count - 1;
                m_pendingRowColumns->pData[m_pendingRowColumns->dwSize++] = row;
                m_pendingRowOffsets->pData[m_pendingRowOffsets->dwSize++] = row;
            }
        }

        /// <summary>Makes room for rows more pending entries (two numbers each in the columns array).</summary>
        private void ReservePendingRows(_FINDDOC_PENDING_COLUMNS* pending, uint rows)
        {
            if (null == pending)
                return;
            // Capacity is counted in ints. Growth at least doubles it. Example: capacity 4 with 6
            // needed grows to max(6, 8) = 8.
            uint needed = rows * 2;
            if (needed <= pending->dwCapacity)
                return;
            uint capacity = Math.Max(needed, pending->dwCapacity * 2);
            int* data = (int*)new_delete.operator_new(capacity * sizeof(int));
            // Only the dwSize ints in use are copied before the old array is released and
            // replaced.
            for (uint i = 0; i < pending->dwSize; i++)
                data[i] = pending->pData[i];
            new_delete.operator_delete(pending->pData);
            pending->pData = data;
            pending->dwCapacity = capacity;
        }

        /// <summary>Turns the pending rows into instances: those whose properties meet the criteria, up to the request's limit.</summary>
        private void EnsurePendingInstances()
        {
            // With nothing pending, the method returns before the joined properties are prepared.
            if (null == m_pendingRowColumns || 0 == m_pendingRowColumns->dwSize)
                return;
            InitializeJoinedProperties();
            // A limit of zero or below keeps every passing row.
            int limit = m_requestData.LimitTo;
            // One row structure is reused for every pending row. m_result points at it during the
            // build and is reset to null after the loop.
            _FINDDOC_RESULT row = new _FINDDOC_RESULT();
            // The loop steps over pairs, and i + 1 < dwSize keeps an unpaired last entry from
            // being read.
            for (uint i = 0; i + 1 < m_pendingRowColumns->dwSize; i += 2)
            {
                row.hBuffer = (_DMSBUFFER*)m_foundBuffers[m_pendingRowColumns->pData[i]];
                row.iRow = m_pendingRowColumns->pData[i + 1];
                // The project and item ids are read from the row's own buffer before the instance
                // is built.
                row.lProjectId = Module1.aaApi_DmsDataBufferGetNumericProperty(row.hBuffer, DmsColumns.ProjectId, row.iRow);
                row.lItemId = Module1.aaApi_DmsDataBufferGetNumericProperty(row.hBuffer, DmsColumns.Id, row.iRow);
                m_result = &row;
                // With m_result set to the current row, the builder is given this buffer at index
                // 0. Without a selection, all properties are loaded.
                IECInstance instance = InstanceBuilder.CreateInstance(m_connection, m_dmsSession, this, 0, m_classInfo,
                    m_selectCriteria ?? new SelectCriteria { SelectAllProperties = true }, m_requestData.OperationContextData, m_requestData.Modifiers);
                // Duplicates are checked only against rows already accepted, by InstanceId.
                bool duplicate = m_checkDuplicates && m_resultList.Exists(found => found.InstanceId == instance.InstanceId);
                // the criteria may name properties that are not selected: they are met by the row's values
                IECInstance values = null == m_whereCriteria ? instance : InstanceBuilder.CreateInstance(m_connection, m_dmsSession, this, 0, m_classInfo,
                    new SelectCriteria { SelectAllProperties = true }, m_requestData.OperationContextData, m_requestData.Modifiers);
                // Duplicate and failing rows are dropped without counting toward m_skipped.
                if (duplicate || !DefaultRequestHandler.PassesCriteria(values, m_whereCriteria))
                    continue;
                // Only passing rows beyond the limit are counted. Example: limit 2 with 5 passing
                // rows keeps 2 and counts 3 as skipped.
                if (limit > 0 && m_resultList.Count >= limit)
                {
                    ++m_skipped;
                    continue;
                }
                // Join data is filled only for the rows that are kept.
                FillFindResultJoinData(m_classInfo, m_result, instance, m_requestCache);
                m_resultList.Add(instance);
            }
            m_result = null;
            // Resetting the sizes makes a later call return early until AddFound adds new rows.
            m_pendingRowColumns->dwSize = 0;
            m_pendingRowOffsets->dwSize = 0;
            // Every found buffer is freed here, whether or not its rows were kept, so the built
            // instances must not depend on the buffers afterwards.
            foreach (IntPtr buffer in m_foundBuffers)
                Module1.aaApi_DmsDataBufferFree((_DMSBUFFER*)buffer);
            m_foundBuffers.Clear();
        }

        /// <summary>
        /// Prepares the joins that a find fills itself (the relationships that FillFindResultJoinData leaves to it: a
        /// document's environment, folder and file properties), each with its relationship's handler; once.
        /// </summary>
        private void InitializeJoinedProperties()
        {
            // The flag is set before the loop, so the joins are prepared on the first call only.
            if (m_initialized)
                return;
            m_initialized = true;
            for (int i = 0; null != m_selectCriteria && i < m_selectCriteria.SelectedRelatedInstances.Count; i++)
            {
                RelatedInstanceSelectCriteria join = m_selectCriteria.SelectedRelatedInstances[i];
                IECRelationshipClass relClass = join.RelatedClassSpecifier.RelationshipClass;
                // Only these three relationship names, compared exactly and case-sensitively, are
                // filled by the find. Every other selected relationship is skipped.
                if (!relClass.Name.Equals("DocumentEnvironment") && !relClass.Name.Equals("DocumentParent") && !relClass.Name.Equals("DocumentFileProperties"))
                    continue;
                JoinedProperties joined = new JoinedProperties
                {
                    classInfo = join.RelatedClassSpecifier.RelatedClass,
                    relClass = relClass,
                    selectCriteria = join,
                    whereCriteria = GetRelatedCriteria(relClass, m_whereCriteria),
                    handlers = new Dictionary<string, IRelationshipRequestHandler>(),
                };
                // The handler is stored under the relationship's name, so each join holds one
                // handler.
                joined.handlers[relClass.Name] = DmsObjectClassFactory.GetInstance().CreateRelationshipRequestHandler(ref m_requestData, join.RelatedClassSpecifier,
                    m_classInfo, join, joined.whereCriteria, m_requestCache);
                m_joinedProperties.Add(joined);
            }
        }

        /// <summary>The values of the joined properties of a found row: for each join, its handler's instances.</summary>
        private void FillJoinData(_FINDDOC_RESULT* result, IECInstance resultInstance, IExtendedParameters requestCache)
        {
            // Joins without handlers are skipped.
            foreach (JoinedProperties joined in m_joinedProperties)
            {
                if (null == joined.handlers)
                    continue;
                foreach (IRelationshipRequestHandler handler in joined.handlers.Values)
                {
                    // Each handler queries against this buffer at index 0 for the given instance.
                    // A null answer adds nothing.
                    ArrayListDataSupplier related = handler.ExecuteQuery(this, 0, resultInstance);
                    if (null == related)
                        continue;
                    foreach (IECInstance instance in related)
                        resultInstance.GetRelationshipInstances().Add(joined.relClass, RelatedInstanceDirection.Forward, instance, Guid.NewGuid().ToString());
                }
            }
        }
    }
}
