// The half of ODSApi whose bodies were native: the object data store (ODS) of the DMS server. Its classes come from the
// server API (aaOApi_*); its instances are rows of the data source's table "odsinstances" through the server API:
// class id, instance id, project id, document GUID, label, then "name=value" pairs separated by ';'.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace DMSServerExtension
{
    public partial class ODSApi
    {
        /// <summary>
        /// ODS instances live as rows of one server table that is read and rewritten through the
        /// server API. ReadInstances loads every row, unpacks the values column into name/value
        /// pairs and filters by class. The operation executors find a row by class id and instance
        /// id, change it in memory and write the whole line back with aaApi_TableReplaceRow under
        /// OdsInstanceRow.Key. An instance's class id comes from its EC class name through the
        /// aaOApi lookups, and its ODS id comes from its InstanceId text. Evaluate fills a view's
        /// format from a row, and the two category builders use it to name their categories.
        /// </summary>
        internal const string InstanceTable = "odsinstances";

        /// <summary>One ODS instance as the table holds it.</summary>
        internal class OdsInstanceRow
        {
            public int ClassId;
            public int InstanceId;
            public int ProjectId;
            public string DocumentGuid;
            public string Label;
            public Dictionary<string, string> Values = new Dictionary<string, string>();

            /// <summary>
            /// Class id and instance id are joined by a tab, so class 7 and instance 12 give
            /// "7\t12". This string is both the key of the replace call and the first two fields of
            /// ToLine.
            /// </summary>
            public string Key => string.Format(CultureInfo.InvariantCulture, "{0}\t{1}", ClassId, InstanceId);

            public string ToLine()
            {
                StringBuilder values = new StringBuilder();
                foreach (KeyValuePair<string, string> value in Values)
                    values.Append(values.Length > 0 ? ";" : "").Append(value.Key).Append('=').Append(value.Value);
                // Fields are written in the order ReadInstances reads columns 1 to 6: class,
                // instance, project, GUID, label, values. A null GUID or label formats as empty
                // text.
                return string.Format(CultureInfo.InvariantCulture, "{0}\t{1}\t{2}\t{3}\t{4}", Key, ProjectId, DocumentGuid, Label, values);
            }
        }

        /// <summary>Prepares the ODS for a connection: its working folder.</summary>
        public static void Initialize(RepositoryConnection connection)
        {
            // The writer lock keeps this setup from running while any other holder of
            // s_initializationLock runs. The finally block releases the lock even when OdsWorkDir
            // throws.
            s_initializationLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                OdsWorkDir(connection);
            }
            finally
            {
                s_initializationLock.ReleaseWriterLock();
            }
        }

        private static void SetOdsWorkingDir(RepositoryConnection connection, DmsUtility.DMSSession session)
        {
            // The environment variable is process-wide, so the last connection to call this sets
            // ODS_WORKDIR for every caller.
            Environment.SetEnvironmentVariable("ODS_WORKDIR", OdsWorkDir(connection));
        }

        public static unsafe void* GetOdsClassByECName(string ecClassName) => Module1.aaOApi_FindClassPtrByECName(ecClassName);

        public static unsafe string GetOdsClassECName(void* odsClass)
        {
            // A null class pointer or a null name both give null rather than an exception.
            char* name = null == odsClass ? null : Module1.aaOApi_GetClassECName(odsClass);
            return null == name ? null : new string(name);
        }

        public static unsafe string GetOdsClassECName(int classId) => GetOdsClassECName(Module1.aaOApi_FindClassPtrById(classId));

        public static string GetOdsClassECName(RepositoryConnection connection, int classId) => GetOdsClassECName(classId);

        public static unsafe int aaOApi_GetClassId(void* odsClass) => Module1.aaOApi_GetClassId(odsClass);
        public static unsafe void* aaOApi_HrchyGetFirstChildPtr(void* odsClass) => Module1.aaOApi_HrchyGetFirstChildPtr(odsClass);
        public static unsafe void* aaOApi_HrchyGetNextSiblingPtr(void* odsClass) => Module1.aaOApi_HrchyGetNextSiblingPtr(odsClass);
        public static int aaApi_GetNumericSetting(int settingId) => Module1.aaApi_GetNumericSetting(settingId);

        /// <summary>The policy of an ODS-backed class: it can be selected and changed where the ODS holds its class.</summary>
        public static unsafe void GetClassPolicy(PersistenceServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            // All four assertions get the same value: a class is selectable, insertable, updatable
            // and deletable exactly when the ODS finds a class of its EC name. Other assertions
            // are left as they are.
            bool known = null != GetOdsClassByECName(ecClass.Name);
            foreach (string assertionName in policyAssertions)
            {
                if (PersistenceServicePolicy.PolicyAssertionNames.Selectable == assertionName
                    || PersistenceServicePolicy.PolicyAssertionNames.Insertable == assertionName
                    || PersistenceServicePolicy.PolicyAssertionNames.Updateable == assertionName
                    || PersistenceServicePolicy.PolicyAssertionNames.Deleteable == assertionName)
                    policy.SetAssertionValue(assertionName, new PolicyAssertion(known));
            }
        }

        /// <summary>All ODS instance rows (of one class, where classId is above 0).</summary>
        internal static unsafe List<OdsInstanceRow> ReadInstances(int classId)
        {
            List<OdsInstanceRow> rows = new List<OdsInstanceRow>();
            // Every call fetches the whole table and filters by class in managed code below. The
            // finally block frees the buffer even if a row fails to read.
            _DMSBUFFER* buffer = Module1.aaApi_SelectTable(InstanceTable);
            try
            {
                int count = Module1.aaApi_DmsDataBufferGetCount(buffer);
                for (int i = 0; i < count; i++)
                {
                    OdsInstanceRow row = new OdsInstanceRow
                    {
                        ClassId = Module1.aaApi_DmsDataBufferGetNumericProperty(buffer, 1, i),
                        InstanceId = Module1.aaApi_DmsDataBufferGetNumericProperty(buffer, 2, i),
                        ProjectId = Module1.aaApi_DmsDataBufferGetNumericProperty(buffer, 3, i),
                        DocumentGuid = new string(Module1.aaApi_DmsDataBufferGetStringProperty(buffer, 4, i)),
                        Label = new string(Module1.aaApi_DmsDataBufferGetStringProperty(buffer, 5, i)),
                    };
                    // The values column is split on ';' and empty pieces are dropped. Each piece
                    // is cut at its first '=', so a value may itself contain '='. For example,
                    // "a=1;;b=x=y;=z" gives a→1 and b→x=y. "=z" is skipped because equals is 0,
                    // and a repeated name keeps its last value.
                    foreach (string pair in new string(Module1.aaApi_DmsDataBufferGetStringProperty(buffer, 6, i)).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        int equals = pair.IndexOf('=');
                        if (equals > 0)
                            row.Values[pair.Substring(0, equals)] = pair.Substring(equals + 1);
                    }
                    // A classId of 0 or below keeps every row. The id allocation in
                    // ExecuteOperations relies on this to see all classes.
                    if (classId <= 0 || row.ClassId == classId)
                        rows.Add(row);
                }
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(buffer);
            }
            return rows;
        }

        /// <summary>The ODS class (of the instance's class) and instance (its id) of an ODS-backed instance.</summary>
        internal static unsafe bool TryParseInstanceKey(IECInstance instance, out int classId, out int odsInstanceId)
        {
            // A null instance gives class 0 and false. Otherwise the key holds only when the class
            // id is non-zero and InstanceId parses as an invariant integer: "42" gives 42, while
            // "abc" gives false.
            classId = null == instance ? 0 : Module1.aaOApi_GetClassId(GetOdsClassByECName(instance.ClassDefinition.Name));
            odsInstanceId = 0;
            return 0 != classId && int.TryParse(instance.InstanceId, NumberStyles.Integer, CultureInfo.InvariantCulture, out odsInstanceId);
        }

        /// <summary>Inserts, updates or deletes the ODS instances as the operations ask.</summary>
        public static unsafe void ExecuteOperations(RepositoryConnection connection, IList<IECInstance> instances, string comments, IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters contextData)
        {
            // ODS_WORKDIR is set before any table access for the batch.
            SetOdsWorkingDir(connection, DMSRepositoryProvider.GetDMSSession(connection, true));
            foreach (IECInstance instance in instances)
            {
                // Cancellation is checked once per instance, so a cancelled batch stops before the
                // next instance, not part way through an operation sequence.
                batchExecutionController.ThrowIfCanceled();
                void* odsClass = GetOdsClassByECName(instance.ClassDefinition.Name);
                // An instance whose class the ODS does not know throws here, which also ends every
                // instance after it.
                if (null == odsClass)
                    throw new ArgumentException("No ODS class for " + instance.ClassDefinition.Name);
                int classId = Module1.aaOApi_GetClassId(odsClass);
                for (int i = 0; i < operationSequence.Count; i++)
                {
                    ECOperation operation = operationSequence[i];
                    int keyClass, odsInstanceId;
                    // The key is parsed again for each operation because an insert below writes a
                    // new InstanceId. A later operation in the same sequence then sees the
                    // assigned id.
                    bool known = TryParseInstanceKey(instance, out keyClass, out odsInstanceId);
                    if (operation is DeleteOperation)
                    {
                        // A delete writes a null line under the key "class\tid". A zero result is
                        // reported the same way as an id that does not parse: as a missing
                        // instance.
                        if (!known || 0 == Module1.aaApi_TableReplaceRow(InstanceTable, string.Format(CultureInfo.InvariantCulture, "{0}\t{1}", keyClass, odsInstanceId), null))
                            throw new ArgumentException("No ODS instance " + instance.InstanceId);
                    }
                    else if (operation is InsertOperation || operation is UpdateOperation || operation is InsertOrUpdateOperation)
                    {
                        List<OdsInstanceRow> rows = ReadInstances(classId);
                        // Rows are read fresh for each operation. Without a parsed key no row is
                        // looked up, so the operation creates one.
                        OdsInstanceRow row = known ? rows.Find(r => r.InstanceId == odsInstanceId) : null;
                        if (null == row)
                        {
                            // Only Update needs an existing row. Insert and InsertOrUpdate create
                            // a row when none is found, and on an existing id they rewrite it.
                            if (operation is UpdateOperation)
                                throw new ArgumentException("No ODS instance " + instance.InstanceId);
                            // A new id is one more than the largest id across all classes, and at
                            // least 1. Existing ids 3 and 9 give 10; an empty table gives 1.
                            row = new OdsInstanceRow { ClassId = classId, InstanceId = 1 };
                            foreach (OdsInstanceRow other in ReadInstances(0))
                                row.InstanceId = Math.Max(row.InstanceId, other.InstanceId + 1);
                        }
                        // Only non-null property values are written, so a property that is now
                        // null keeps its old stored value. ';' becomes ',' and a tab becomes a
                        // space so a value cannot split the packed column or the line: "a;b\tc" is
                        // stored as "a,b c".
                        foreach (IECProperty property in instance.ClassDefinition)
                        {
                            IECPropertyValue value = instance.GetPropertyValue(property.Name);
                            if (null != value && !value.IsNull)
                                row.Values[property.Name] = value.StringValue.Replace(";", ",").Replace("\t", " ");
                        }
                        // The label follows the Name value when there is one. Otherwise the old
                        // label stays, which is null, and so an empty field, for a new row.
                        row.Label = row.Values.ContainsKey("Name") ? row.Values["Name"] : row.Label;
                        // The whole line is written under its key. The ODS id is then stored on
                        // the instance, so a new instance leaves with the id it was given.
                        Module1.aaApi_TableReplaceRow(InstanceTable, row.Key, row.ToLine());
                        instance.InstanceId = row.InstanceId.ToString(CultureInfo.InvariantCulture);
                    }
                }
            }
        }

        /// <summary>Relates ODS instances to projects (insert: the project of the relationship's target; delete: none).</summary>
        public static void ExecuteOdsInstanceProjectRelationshipOperations(RepositoryConnection connection, IList<IECInstance> instances, IList<ECOperation> operationSequence, BatchExecutionController<IECInstance> batchExecutionController)
        {
            foreach (IECInstance instance in instances)
            {
                batchExecutionController.ThrowIfCanceled();
                IECRelationshipInstance relationship = instance as IECRelationshipInstance;
                int classId, odsInstanceId, projectId;
                if (null == relationship || !TryParseInstanceKey(relationship.Source, out classId, out odsInstanceId))
                    throw new ArgumentException("An ODS instance to project relationship relates an ODS instance");
                // The sequence counts as a delete if any of its operations is a DeleteOperation,
                // wherever it stands in the list. A delete sets the project id to 0.
                bool delete = false;
                foreach (ECOperation operation in operationSequence)
                    delete |= operation is DeleteOperation;
                // Except for a delete, the target's InstanceId must be an integer folder id, for
                // example "105".
                if (!delete && !int.TryParse(relationship.Target?.InstanceId, out projectId))
                    throw new ArgumentException("An ODS instance to project relationship relates a folder");
                // The source's row must already exist in its class; this method only changes its
                // project column.
                OdsInstanceRow row = ReadInstances(classId).Find(r => r.InstanceId == odsInstanceId);
                if (null == row)
                    throw new ArgumentException("No ODS instance " + relationship.Source.InstanceId);
                row.ProjectId = delete ? 0 : int.Parse(relationship.Target.InstanceId, CultureInfo.InvariantCulture);
                Module1.aaApi_TableReplaceRow(InstanceTable, row.Key, row.ToLine());
            }
        }

        /// <summary>A format evaluated for an instance: #n and @name (or @"name") stand for the instance's values.</summary>
        internal static string Evaluate(string format, OdsInstanceRow row)
        {
            // A null format gives the row's label, and a null row gives null.
            if (null == format || null == row)
                return row?.Label;
            return odsFormatStrParser.Replace(format, match =>
            {
                // Groups 2 and 3 carry a name. When neither matched, group 1 is read as a 1-based
                // position.
                string name = match.Groups[2].Success ? match.Groups[2].Value : match.Groups[3].Success ? match.Groups[3].Value : null;
                if (null == name)
                {
                    int index = int.Parse(match.Groups[1].Value, CultureInfo.InvariantCulture);
                    List<string> values = new List<string>(row.Values.Values);
                    // Positions follow the dictionary's value order. With values [A, B], "#2"
                    // gives B, while "#0" or "#5" give empty text.
                    return index >= 1 && index <= values.Count ? values[index - 1] : "";
                }
                string value;
                // A name the row does not hold gives empty text.
                return row.Values.TryGetValue(name, out value) ? value : "";
            });
        }

        /// <summary>The category of one component: named by the view's format evaluated for it.</summary>
        private static unsafe InstanceCatEntry makeSingleComponentCategory(DmsUtility.DMSSession session, int lClassId, int lInstanceId, char* formula)
        {
            // If no row has the instance id, row is null and the category name is null.
            OdsInstanceRow row = ReadInstances(lClassId).Find(r => r.InstanceId == lInstanceId);
            return new InstanceCatEntry { categoryName = Evaluate(null == formula ? null : new string(formula), row), classId = lClassId, instanceId = lInstanceId };
        }

        /// <summary>One category per instance of the view's related class that shares the component's project.</summary>
        private static unsafe InstanceCatEntry[] executeSavedOdsQueryAndGetCategoryPerInstance(DmsUtility.DMSSession session, int lClassId, int lInstanceId, odscustomviewitem* pCustomViewItem)
        {
            OdsInstanceRow component = ReadInstances(lClassId).Find(r => r.InstanceId == lInstanceId);
            List<InstanceCatEntry> entries = new List<InstanceCatEntry>();
            // An unknown component gives an empty array, not null.
            if (null == component)
                return entries.ToArray();
            string formula = null == pCustomViewItem->col1Formula ? null : new string(pCustomViewItem->col1Formula);
            foreach (OdsInstanceRow row in ReadInstances(pCustomViewItem->lRelatedClassId))
            {
                // A related row qualifies when its ProjectId matches the component's; the
                // component itself is left out. Rows whose ProjectId is 0 after a relationship
                // delete also match each other.
                if (row.ProjectId == component.ProjectId && !(row.ClassId == lClassId && row.InstanceId == lInstanceId))
                    entries.Add(new InstanceCatEntry { categoryName = Evaluate(formula, row), classId = row.ClassId, instanceId = row.InstanceId });
            }
            return entries.ToArray();
        }
    }
}
