/*
 * Wraps DMS client calls for monikers, SQL statements, link-table attributes and item searches.
 * The moniker helpers turn document or project GUIDs and strings into moniker handles, and turn
 * handles back into strings. Whenever the native side allocates a string array, the helper copies
 * it into managed strings and then releases it with aaApi_Free. SQL.Select and Attribute.Select
 * read a native data buffer into columns first and then values per row. Query.FindItems lists
 * documents or projects, filters them in managed code against criteria lines, and picks out the
 * result columns. Every method that works on a datasource does so inside a using block of
 * ActiveDatasourceSwitch built from that datasource's handle.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using static ProjectWise.NativeMethods;

// More of the API members whose bodies were native (see Api.Native.cs): monikers, SQL, attributes, search.
namespace ProjectWise
{
    public partial class Moniker
    {
        /// <summary>
        /// Makes one native call per document, each with a count of 1 and that document's
        /// PersistentId, so the output order matches the input order. An empty array gives an empty
        /// result, and the first failed call throws PwException.
        /// </summary>
        public static unsafe Moniker[] CreateFrom(Datasource ds, DocumentId[] documents)
        {
            // The switch is disposed when the block ends, and that holds when PwException leaves
            // the loop too.
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Moniker[] monikers = new Moniker[documents.Length];
                for (int i = 0; i < documents.Length; ++i)
                {
                    Guid guid = documents[i].PersistentId;
                    void* handle = null;
                    // The call writes the moniker handle through the pointer; a return of zero
                    // counts as failure.
                    if (0 == aaApi_GetDocumentMonikersByGuids(1, &guid, &handle))
                    {
                        throw new PwException();
                    }
                    monikers[i] = new Moniker(handle);
                }
                return monikers;
            }
        }

        /// <summary>
        /// Same steps as the document overload, but the lookup goes through
        /// aaApi_GetProjectMonikersByGuids.
        /// </summary>
        public static unsafe Moniker[] CreateFrom(Datasource ds, ProjectId[] projects)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Moniker[] monikers = new Moniker[projects.Length];
                for (int i = 0; i < projects.Length; ++i)
                {
                    Guid guid = projects[i].PersistentId;
                    void* handle = null;
                    if (0 == aaApi_GetProjectMonikersByGuids(1, &guid, &handle))
                    {
                        throw new PwException();
                    }
                    monikers[i] = new Moniker(handle);
                }
                return monikers;
            }
        }

        /// <summary>
        /// Parses each string with its own call, then collects the resulting handles into one
        /// contiguous array so they can be passed as a single range to HandlesToObjects.
        /// </summary>
        public static unsafe Moniker[] CreateFrom(string[] monikers, ResourceType resType, ConversionFlags conversionOptions)
        {
            // one string at a time: the client hands back each moniker's handle in a slot of its own
            void*[] parsed = new void*[monikers.Length];
            for (int i = 0; i < monikers.Length; ++i)
            {
                void* handle = null;
                // Pinning keeps the string's characters in place while the native call reads them,
                // and strings acts as a one-element array of string pointers.
                fixed (char* text = monikers[i])
                {
                    char* strings = text;
                    // CreateFlags folds resType and conversionOptions into the single flag
                    // argument the client takes.
                    if (0 == aaApi_StringsToMonikers(1, &handle, &strings, CreateFlags(resType, conversionOptions)))
                    {
                        throw new PwException();
                    }
                }
                parsed[i] = handle;
            }
            // The array is pinned only while HandlesToObjects runs. The cv struct marks the range
            // from first up to last, with end equal to last, so three strings give last = p + 3.
            fixed (void** p = parsed)
            {
                NativeStd.cv handles = new NativeStd.cv();
                handles.first = p;
                handles.last = p + parsed.Length;
                handles.end = handles.last;
                return HandlesToObjects(&handles);
            }
        }

        /// <summary>
        /// Converts all the handles in one batched call. It then copies handles.Length entries from
        /// the native string array and frees that array in finally, which also runs if copying
        /// throws.
        /// </summary>
        public static unsafe string[] ToStrings(Moniker[] monikers, ResourceType resType, ConversionFlags conversionOptions)
        {
            void*[] handles = new void*[monikers.Length];
            for (int i = 0; i < monikers.Length; ++i)
            {
                handles[i] = monikers[i]._Handle;
            }
            // Stays null until the native call fills it in.
            char** strings = null;
            fixed (void** h = handles)
            {
                if (0 == aaApi_MonikersToStrings(handles.Length, h, &strings, CreateFlags(resType, conversionOptions)))
                {
                    throw new PwException();
                }
            }
            try
            {
                string[] result = new string[handles.Length];
                for (int i = 0; i < result.Length; ++i)
                {
                    result[i] = new string(strings[i]);
                }
                return result;
            }
            finally
            {
                aaApi_Free(strings);
            }
        }

        /// <summary>The resources a moniker stands for (a project's documents, a document itself) as strings.</summary>
        public unsafe string[] Expand(ResourceType resType, ConversionFlags conversionOptions)
        {
            // The native call sets count, and the loop reads exactly that many strings. A count of
            // 0 gives an empty array, and the strings are still freed.
            char** strings = null;
            uint count = 0;
            if (0 == aaApi_ExpandMoniker(_Handle, &strings, &count, CreateFlags(resType, conversionOptions)))
            {
                throw new PwException();
            }
            try
            {
                string[] result = new string[count];
                for (int i = 0; i < result.Length; ++i)
                {
                    result[i] = new string(strings[i]);
                }
                return result;
            }
            finally
            {
                aaApi_Free(strings);
            }
        }
    }

    public partial class SQL
    {
        /// <summary>Runs a SELECT statement; each row's values by column.</summary>
        public SqlQuery.Properties[] Select(string statement, IEnumerable<Binding> binding)
        {
            // Reads the column descriptors once, then builds one Value per column for each row.
            // For example, 2 columns and 3 rows give 3 Properties of 2 values each, in buffer
            // order.
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                // The buffer's constructor runs the statement through aaApi_SqlSelectDataBuffer,
                // and it does so while the switch is active.
                SqlQuery.Buffer buf = new SqlQuery.Buffer(ds, statement);
                int columnCount = buf.GetColumnCount();
                SqlQuery.Column[] columns = new SqlQuery.Column[columnCount];
                for (uint c = 0; c < columnCount; ++c)
                {
                    columns[c] = new SqlQuery.Column(buf, c);
                }
                SqlQuery.Properties[] rows = new SqlQuery.Properties[buf.Length];
                for (uint r = 0; r < buf.Length; ++r)
                {
                    SqlQuery.Value[] values = new SqlQuery.Value[columnCount];
                    for (uint c = 0; c < columnCount; ++c)
                    {
                        values[c] = new SqlQuery.Value(columns[c], buf, r, c);
                    }
                    rows[r] = new SqlQuery.Properties(ds, buf, r, columns, values);
                }
                return rows;
            }
        }
    }

    public partial class SQL
    {
        /// <summary>Runs a statement that selects nothing (insert, update, delete).</summary>
        public unsafe void Execute(string statement)
        {
            // The statement stays pinned for the native call, and a return of zero throws
            // PwException.
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* s = statement)
            {
                if (0 == aaApi_ExecuteSqlStatement(s))
                {
                    throw new PwException();
                }
            }
        }
    }

    public partial class Query
    {
        public partial class ItemReference
        {
            /// <summary>
            /// The static constructor sets these GUIDs once, before the class is first used.
            /// </summary>
            static ItemReference()
            {
                TypeSystemDBTableGeneric = new Guid("5b0b2f0c-8b1e-4c43-9a57-1f7d3a0e6c11");
                TypeSystemDms = new Guid("5b0b2f0c-8b1e-4c43-9a57-1f7d3a0e6c12");
            }
        }

        public static partial class AuxParameter
        {
            /// <summary>
            /// SelectItems matches aux parameters against PurposeFindDocGuids or
            /// PurposeFindProjGuids, depending on whether the search is for documents or projects.
            /// </summary>
            static AuxParameter()
            {
                PurposeFindProjGuids = new Guid("9e3a6f20-5d41-4b8a-8c2e-0a6b7d1f3e01");
                PurposeFindDocGuids = new Guid("9e3a6f20-5d41-4b8a-8c2e-0a6b7d1f3e02");
                PurposeFindDocFlags = new Guid("9e3a6f20-5d41-4b8a-8c2e-0a6b7d1f3e03");
                PurposeDocsNeedFileAccess = new Guid("9e3a6f20-5d41-4b8a-8c2e-0a6b7d1f3e04");
            }
        }

        public partial class Criteria
        {
            internal sealed class Line
            {
                internal Buffer.Type ItemType;
                internal int PropertyId;
                internal Operator Relation;
                internal string Value;
            }

            /// <summary>
            /// Lines keep the order they were added in, and FindItems keeps an item only if every
            /// line holds for it.
            /// </summary>
            internal readonly List<Line> Lines = new List<Line>();

            public void Add(Int32 lOrGroup, CriteriaGroupType groupType, CriteriaValueType valueType, Buffer.Type itemType,
                int propertyId, Operator lRelationId, PropType lFieldType, string lpctstrFieldValue)
            {
                // Only the item type, the property id, the relation and the value text go into the
                // stored line.
                Lines.Add(new Line { ItemType = itemType, PropertyId = propertyId, Relation = lRelationId, Value = lpctstrFieldValue });
            }
        }

        /// <summary>
        /// Finds documents or projects: those the aux parameters name (by GUID), else all of the datasource, kept where
        /// every criteria line holds; each row holds the search context's result columns.
        /// </summary>
        public object[][] FindItems(SearchContext searchContext, Criteria criteria)
        {
            // A from-type id equal to Document selects documents, and any other id is searched as
            // projects.
            bool documents = searchContext.fromType.typeId == (int)Buffer.Type.Document;
            List<object[]> rows = new List<object[]>();
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                foreach (Func<int, object> item in SelectItems(searchContext, documents))
                {
                    // A null criteria keeps every item, and so does an empty Lines list, because
                    // All over no lines is true. Each line checks the item's value for its own
                    // property id.
                    if (null != criteria && !criteria.Lines.All(l => Holds(l, item(l.PropertyId))))
                    {
                        continue;
                    }
                    // Row values come out in resultColumns order, each one read by its property
                    // id.
                    rows.Add(searchContext.resultColumns.Select(c => item(c.propertyId)).ToArray());
                }
            }
            return rows.ToArray();
        }

        /// <summary>
        /// This is a lazy iterator that yields one value getter per item. Because it is lazy, all
        /// of its lookups run while FindItems's datasource switch is active.
        /// </summary>
        private IEnumerable<Func<int, object>> SelectItems(SearchContext context, bool documents)
        {
            Guid purpose = documents ? AuxParameter.PurposeFindDocGuids : AuxParameter.PurposeFindProjGuids;
            // Aux parameters whose Value is an IEnumerable<Guid> are flattened. For example, one
            // parameter holding two GUIDs plus another holding one GUID give three GUIDs.
            List<Guid> guids = context.auxParameters.OfType<IAuxParameterInternal>()
                .Where(a => a.Purpose == purpose)
                .SelectMany(a => a.Value is IEnumerable<Guid> many ? many : new[] { (Guid)a.Value })
                .ToList();
            if (documents)
            {
                // When there are GUIDs, each one is looked up and any that come back null are
                // dropped; a repeated GUID yields the item twice. With no GUIDs, the search uses
                // every project from SelectChilds(null, null, true) and each project's documents.
                IEnumerable<Document.Properties> docs = guids.Count > 0
                    ? guids.Select(g => ds.Documents.Select(new DocumentId(g))).Where(d => null != d)
                    : ds.Projects.SelectChilds(null, null, true).SelectMany(p => ds.Documents.Select(p.Id, null, null, null, null));
                foreach (Document.Properties d in docs)
                {
                    // The lambda captures d, which is a fresh variable on each foreach pass, so
                    // every getter reads its own document.
                    yield return id => d.GetValue(id);
                }
            }
            else
            {
                IEnumerable<Project.Properties> projects = guids.Count > 0
                    ? guids.Select(g => ds.Projects.Select(new ProjectId(g))).Where(p => null != p)
                    : ds.Projects.SelectChilds(null, null, true);
                foreach (Project.Properties p in projects)
                {
                    yield return id => p.GetValue(id);
                }
            }
        }

        private static bool Holds(Criteria.Line line, object value)
        {
            // Values are converted with the invariant culture, so 12.5 becomes "12.5" on any
            // machine. A null value becomes "", so ISNULL treats null and empty text alike.
            string text = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? "";
            switch (line.Relation)
            {
                // Equality is ordinal and ignores case.
                case Operator.DMS_RELATION_EQUAL: return string.Equals(text, line.Value, StringComparison.OrdinalIgnoreCase);
                case Operator.DMS_RELATION_NOTEQUAL: return !string.Equals(text, line.Value, StringComparison.OrdinalIgnoreCase);
                case Operator.DMS_RELATION_ISNULL: return text.Length == 0;
                case Operator.DMS_RELATION_ISNOTNULL: return text.Length != 0;
                case Operator.DMS_RELATION_ISLIKE: return IsLike(text, line.Value);
                case Operator.DMS_RELATION_ISNOTLIKE: return !IsLike(text, line.Value);
                // A relation not listed above never filters anything out.
                default: return true;
            }
        }

        /// <summary>
        /// Builds an anchored, case-insensitive regex from a LIKE pattern in which % and * match
        /// any run of characters and _ matches exactly one. Escaping comes first so that every
        /// other character is matched literally. That is why * appears as \* when it is replaced.
        /// For example, "ab_%" becomes "^ab..*$", which matches "abc" but not "ab".
        /// </summary>
        private static bool IsLike(string text, string pattern)
        {
            string regex = "^" + System.Text.RegularExpressions.Regex.Escape(pattern ?? "").Replace("%", ".*").Replace("\\*", ".*").Replace("_", ".") + "$";
            return System.Text.RegularExpressions.Regex.IsMatch(text, regex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }
    }

    namespace EnvAttr
    {
        public partial class Attribute
        {
            /// <summary>The attribute record of a document in a link table, or null where it has none.</summary>
            public static unsafe Attribute Select(Datasource datasource, DocumentId doc, int tableId, SelectFlags flags)
            {
                // Looks up the document's link-table data by its GUID. A buffer with no rows gives
                // null; otherwise only row 0 is turned into columns and values.
                using (new ActiveDatasourceSwitch(datasource.Handle))
                {
                    Guid guid = doc.PersistentId;
                    Buffer buffer = new Buffer(aaApi_GUIDSelectLinkDataDataBuffer(tableId, 0, &guid, 0, (int)flags, null, null, 0, 1));
                    if (buffer.Length == 0)
                    {
                        return null;
                    }
                    int n = buffer.GetColumnCount();
                    Column[] columns = new Column[n];
                    Value[] values = new Value[n];
                    for (uint i = 0; i < n; ++i)
                    {
                        columns[i] = new Column(buffer, i);
                        values[i] = new Value(columns[i], buffer, 0, i);
                    }
                    return new Attribute(datasource, tableId, new Properties(datasource, buffer, 0, columns, values), true);
                }
            }
        }
    }
}

namespace ProjectWise.Document
{
    public partial class Properties
    {
        private static readonly int[] GuidProperties = { 47, 48, 49 };
        private static readonly int[] StringProperties = { 20, 21, 22, 23, 24, 25, 26, 27, 28, 40, 41, 46, 53, 56 };

        /// <summary>A property's value by its id (Buffer.Property), as the search hands it back.</summary>
        internal object GetValue(int propertyId)
        {
            // Chooses the getter by which list the id is in. An id in GuidProperties goes to
            // GetGuidProperty, and any id in neither list goes to GetNumericProperty.
            if (Array.IndexOf(GuidProperties, propertyId) >= 0) return Buff.GetGuidProperty((uint)propertyId, Idx);
            if (Array.IndexOf(StringProperties, propertyId) >= 0) return Buff.GetStringProperty((uint)propertyId, Idx);
            return Buff.GetNumericProperty((uint)propertyId, Idx);
        }
    }
}

namespace ProjectWise.Project
{
    public partial class Properties
    {
        /// <summary>
        /// Projects keep their own id lists, so the same id can be routed differently for a project
        /// than for a document.
        /// </summary>
        private static readonly int[] GuidProperties = { 25, 26 };
        private static readonly int[] StringProperties = { 12, 13, 14, 15, 16, 17 };

        /// <summary>A property's value by its id (Buffer.Property), as the search hands it back.</summary>
        internal object GetValue(int propertyId)
        {
            if (Array.IndexOf(GuidProperties, propertyId) >= 0) return Buff.GetGuidProperty((uint)propertyId, Idx);
            if (Array.IndexOf(StringProperties, propertyId) >= 0) return Buff.GetStringProperty((uint)propertyId, Idx);
            return Buff.GetNumericProperty((uint)propertyId, Idx);
        }
    }
}

namespace ProjectWise.SqlQuery
{
    internal partial class Buffer
    {
        /// <summary>
        /// Select runs as the argument to the base constructor, so the statement is executed before
        /// this.ds is assigned.
        /// </summary>
        internal unsafe Buffer(Datasource ds, string statement) : base(Select(statement))
        {
            this.ds = ds;
        }

        private static unsafe void* Select(string statement)
        {
            fixed (char* s = statement)
            {
                return aaApi_SqlSelectDataBuffer(s, null);
            }
        }
    }

    public partial class Value
    {
        public string Data
        {
            get
            {
                // The value is read from the buffer on every get, using this value's row and
                // column.
                return Buff.GetColumnValue(RowIdx, ColIdx);
            }
        }
    }
}
