// The halves of the persistence provider, the instance builder and the view mapper whose bodies were native: queries
// routed to the class factory's request handlers, operations to its executors, the schemas of a connection, and the
// instances made from the rows of the DMS server API's buffers.
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    public partial class DMSPersistenceProvider
    {
        /// <summary>
        /// Holds the schema that UpdateSchema builds; it stays null until the first successful
        /// build, and GetSchema returns it only after that.
        /// </summary>
        private IECSchema m_dynamicSchema;

        /// <summary>Runs the query through the request handler of each class searched; the results of all of them.</summary>
        public override QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            if (null == connection)
                throw new ArgumentNullException("connection");
            if (null == query)
                throw new ArgumentNullException("query");
            // Connections this provider does not support get null rather than an exception.
            if (!SupportsConnection(connection))
                return null;
            // The schema is built before any handler runs, so the dynamic classes exist for the
            // queries below.
            UpdateSchema(connection);
            ArrayListDataSupplier results = new ArrayListDataSupplier();
            int truncated = 0;
            foreach (SearchClass searchClass in query.SearchClasses)
            {
                IQueryRequestHandler handler = DmsObjectClassFactory.GetInstance().CreateQueryRequestHandler(connection, searchClass.Class.Schema, query, searchClass.Class, extendedParameters, loadModifiers);
                // A search class without a handler fails the whole query, even when other classes
                // already returned results.
                if (null == handler)
                    throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, "The class {0} cannot be queried", searchClass.ClassName));
                int totalCount = 0;
                ArrayListDataSupplier found = handler.ExecuteQuery(query.WhereClause, ref totalCount);
                if (null != found)
                    results.AddRange(found);
                // Each class adds the larger of its reported total and what it returned. For
                // example, a handler that reports 500 but returns 100 adds 500; one that reports 0
                // and returns 100 adds 100.
                truncated += Math.Max(totalCount, null == found ? 0 : found.Count);
            }
            // TruncatedCount is written only when a parameter bag exists and the summed totals
            // exceed what was returned. In the first case above, 500 against 100 sets it to 500.
            if (null != extendedParameters && truncated > results.Count)
                extendedParameters["TruncatedCount"] = truncated;
            // All results go into one QueryResults whose count is the number actually returned.
            return new QueryResults(connection, results.Count, pageSize, results);
        }

        /// <summary>Hands the instances, grouped by class, to the executors that the class factory registers for their classes.</summary>
        public override void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string listName, IList<ECOperation> operations,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters context)
        {
            if (null == connection)
                throw new ArgumentNullException("connection");
            if (!SupportsConnection(connection))
                return;
            UpdateSchema(connection);
            // One execution data object is shared by every executor created below. The static
            // schema is passed, and null load modifiers become None.
            ExecutionData executionData = new ExecutionData
            {
                Connection = connection,
                Schema = m_staticSchema,
                Comments = listName,
                LoadModifiers = loadModifiers ?? LoadModifiers.None,
                WriteModifiers = writeModifiers,
                BatchExecutionController = batchExecutionController,
                ContextData = context,
            };
            // Instances whose executors the comparer treats as equal share one list. The executor
            // created first for a group is the one kept and called.
            Dictionary<IOperationsExecutor, List<IECInstance>> partitions = new Dictionary<IOperationsExecutor, List<IECInstance>>(new ExecutorTypeEqualityComparer());
            foreach (IECInstance instance in container.ElementsInAllPages)
            {
                IOperationsExecutor executor = DmsObjectClassFactory.GetInstance().CreateOperationsExecutor(instance.ClassDefinition, executionData);
                // Instances whose class has no registered executor are skipped without error.
                if (null == executor)
                    continue;
                List<IECInstance> instances;
                if (!partitions.TryGetValue(executor, out instances))
                    partitions[executor] = instances = new List<IECInstance>();
                instances.Add(instance);
            }
            foreach (KeyValuePair<IOperationsExecutor, List<IECInstance>> partition in partitions)
                partition.Key.ExecuteOperations(partition.Value, operations);
        }

        public override IECSchema GetSchema(RepositoryConnection connection, string schemaFullName)
        {
            // Unsupported connections, or a provider without a static schema, return null before
            // any schema is built.
            if (!SupportsConnection(connection) || null == m_staticSchema)
                return null;
            UpdateSchema(connection);
            // A schema matches by either its full name or its short name; the static schema is
            // checked first.
            if (schemaFullName == m_staticSchema.FullName || schemaFullName == m_staticSchema.Name)
                return m_staticSchema;
            if (null != m_dynamicSchema && (schemaFullName == m_dynamicSchema.FullName || schemaFullName == m_dynamicSchema.Name))
                return m_dynamicSchema;
            return null;
        }

        /// <summary>
        /// Builds the dynamic schema of the data source once: the file properties class, an environment class (below
        /// DMSEnvironment) for each row of the table "environments" (id, name, attribute names separated by commas),
        /// and a class for each ODS class.
        /// </summary>
        private unsafe void UpdateSchema(RepositoryConnection connection)
        {
            // Locking the provider makes concurrent first calls build once. Later calls return at
            // once because the flag is set last.
            lock (this)
            {
                if (m_staticSchemaUpdated || null == m_staticSchema)
                    return;
                // The dynamic schema is rebuilt from scratch and replaces nothing until it is
                // complete.
                ECSchema dynamic = new ECSchema("Bentley_DMS_Dynamic", 1, 0);
                ECClass fileProperties = new ECClass("DMSFileProperties");
                fileProperties.Add(new ECProperty("Prop_FileSize", ECObjects.LongType));
                fileProperties.Add(new ECProperty("Prop_FileModified", ECObjects.DateTimeType));
                dynamic.AddClass(fileProperties);
                // Each row of "environments" becomes one class: column 2 gives its name, and
                // column 3 gives its attributes split on commas. For example, "Title,,Author"
                // yields two string properties; spaces are kept, so "a, b" yields " b".
                _DMSBUFFER* environments = Module1.aaApi_SelectTable("environments");
                try
                {
                    for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(environments); i++)
                    {
                        ECClass environment = new ECClass(new string(Module1.aaApi_DmsDataBufferGetStringProperty(environments, 2, i)));
                        environment.BaseClass = m_staticSchema["DMSEnvironment"];
                        foreach (string attribute in new string(Module1.aaApi_DmsDataBufferGetStringProperty(environments, 3, i)).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                            environment.Add(new ECProperty(attribute, ECObjects.StringType));
                        dynamic.AddClass(environment);
                    }
                }
                finally
                {
                    // The buffer is freed even when building a class throws.
                    Module1.aaApi_DmsDataBufferFree(environments);
                }
                // ODS classes come from instance rows, so a class without any instance gets no
                // dynamic class. Properties are the union of the value names of its rows, all
                // strings: rows with {A,B} and {B,C} give A, B and C.
                foreach (ODSApi.OdsInstanceRow row in ODSApi.ReadInstances(0))
                {
                    string className = ODSApi.GetOdsClassECName(row.ClassId);
                    // Rows whose class id has no EC name are skipped.
                    if (null == className)
                        continue;
                    ECClass odsClass = dynamic[className] as ECClass;
                    if (null == odsClass)
                    {
                        odsClass = new ECClass(className) { BaseClass = m_staticSchema["ODSClass"] };
                        dynamic.AddClass(odsClass);
                    }
                    foreach (string property in row.Values.Keys)
                        if (null == odsClass[property])
                            odsClass.Add(new ECProperty(property, ECObjects.StringType));
                }
                // The schema, the local schema names and the flag are published only at the end,
                // so a failure earlier leaves the provider unbuilt and the next call tries again.
                m_dynamicSchema = dynamic;
                m_localSchemas = new[] { m_staticSchema.FullName, dynamic.FullName };
                m_staticSchemaUpdated = true;
            }
        }

        /// <summary>Whether a document (or the documents of a folder) can get a code: its folder's environment has code rules (table "coderules": environment ids).</summary>
        private unsafe bool IsDocumentCodeBackable(RepositoryConnection connection, IECClass classDefinition, string instanceId)
        {
            // Only documents and folders with an id can get a code; every other class gives false.
            if (null == instanceId || !(classDefinition.Name.Equals("DMSDocument") || classDefinition.Name.Equals("DMSFolder")))
                return false;
            int folderId;
            // The folder id is the text before the first underscore, or the whole id where it has
            // none. For example, both "12_34" and "12" give folder 12, and text that is not a
            // number gives false.
            if (!int.TryParse(instanceId.Split('_')[0], out folderId))
                return false;
            _DMSBUFFER* folder = Module1.aaApi_SelectProjectDataBuffer(0, folderId);
            int environment;
            try
            {
                if (Module1.aaApi_DmsDataBufferGetCount(folder) <= 0)
                    return false;
                // This column of the folder's row is read as the environment id used to look up
                // the code rules.
                environment = Module1.aaApi_DmsDataBufferGetNumericProperty(folder, 21, 0);
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(folder);
            }
            // Any matching row of "coderules" makes the document codable; no row gives false.
            _DMSBUFFER* rules = Module1.aaApi_SelectTableFiltered("coderules", "1=" + environment.ToString(CultureInfo.InvariantCulture));
            try
            {
                return Module1.aaApi_DmsDataBufferGetCount(rules) > 0;
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rules);
            }
        }
    }

    public partial class InstanceBuilder
    {
        /// <summary>
        /// An instance of the class from a row of a buffer: its id from the class's key columns, and each selected
        /// property (all where the criteria select all or none is named) from the column its DMS_BUFFERCOLUMNID names; a
        /// view column whole, with the properties that it shows mapped from its type and name.
        /// </summary>
        public static unsafe IECInstance CreateInstance(RepositoryConnection connection, DMSSession dmsSession, IDmsBuffer buffer, int iIndex, IECClass classInfo,
            SelectCriteria selectCriteria, IExtendedParameters operationContextData, LoadModifiers modifiers)
        {
            // Column ids and key columns come from the per-class cache rather than the schema's
            // attributes each time.
            ClassCustomAttributeCache cache = ClassCustomAttributeCache.GetCachedClass(classInfo);
            IECInstance instance = classInfo.CreateInstance();
            // The id comes from the class's key columns in this row, read with the session handle.
            instance.InstanceId = cache.CreateInstanceId(dmsSession.Handle, buffer, iIndex);
            bool isViewColumn = "DMSViewColumn" == classInfo.Name;
            // View columns always read every property, because MapColumn needs their Type, Name,
            // FieldName and FieldContext. Other classes read every property when the criteria are
            // null, select all, or name none.
            IEnumerable<IECProperty> properties = isViewColumn || null == selectCriteria || selectCriteria.SelectAllProperties || 0 == selectCriteria.SelectedProperties.Count
                ? (IEnumerable<IECProperty>)classInfo : selectCriteria.SelectedProperties;
            foreach (IECProperty property in properties)
            {
                ClassCustomAttributeCache.CachedProperty column = new ClassCustomAttributeCache.CachedProperty(cache, property);
                // Properties without a column, and selected properties this class does not
                // declare, are left unset.
                if (column.ColumnId <= 0 || null == classInfo[property.Name])
                    continue;
                uint row = (uint)iIndex;
                switch (column.Type)
                {
                    case ClassCustomAttributeCache.PropertyType.Int32:
                        instance[property.Name].NativeValue = buffer.GetNumericProperty(column.ColumnId, row);
                        break;
                    case ClassCustomAttributeCache.PropertyType.Int64:
                        // The column is read unsigned and cast to long, so in the default
                        // unchecked context values above long.MaxValue come out negative.
                        instance[property.Name].NativeValue = (long)buffer.GetUint64Property(column.ColumnId, row);
                        break;
                    case ClassCustomAttributeCache.PropertyType.Boolean:
                        instance[property.Name].NativeValue = 0 != buffer.GetNumericProperty(column.ColumnId, row);
                        break;
                    case ClassCustomAttributeCache.PropertyType.Guid:
                        // A null GUID leaves the property unset; otherwise it is stored as braced
                        // text.
                        _GUID* guid = buffer.GetGuidProperty(column.ColumnId, row);
                        if (null != guid)
                            instance[property.Name].StringValue = Utilities.ConvertLPCGUIDToGuid(guid).ToString("B");
                        break;
                    case ClassCustomAttributeCache.PropertyType.DateTime:
                        char* when = buffer.GetStringProperty(column.ColumnId, row);
                        DateTime time;
                        // The text is parsed with the invariant culture, and text without an
                        // offset is taken as local time. Text that does not parse leaves the
                        // property unset.
                        if (null != when && DateTime.TryParse(new string(when), CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out time))
                            instance[property.Name].NativeValue = time;
                        break;
                    default:
                        char* text = buffer.GetStringProperty(column.ColumnId, row);
                        // Every other column type is read as text, and a null pointer leaves the
                        // property unset.
                        if (null != text)
                            instance[property.Name].StringValue = new string(text);
                        break;
                }
            }
            if (isViewColumn)
                ViewMapper.MapColumn(connection, dmsSession, instance);
            return instance;
        }

        /// <summary>The fill information of the properties given: name, ODS attribute (the property's column), type, and the members of a struct.</summary>
        public static PropFillInfoList FillPropNameArray(IECClass classInfo, IEnumerable<IECProperty> properties, LoadModifiers loadModifiers)
        {
            PropFillInfoList list = new PropFillInfoList(classInfo, loadModifiers);
            ClassCustomAttributeCache cache = ClassCustomAttributeCache.GetCachedClass(classInfo);
            // A null property list means every property of the class; each entry records the
            // property's column, which is zero or below where it has none.
            foreach (IECProperty property in properties ?? classInfo)
            {
                list.Add(new PropFillInfo
                {
                    name = property.Name,
                    attrId = new ClassCustomAttributeCache.CachedProperty(cache, property).ColumnId,
                    type = property.Type,
                    isArray = property is ECArrayProperty,
                });
                // When several properties carry DMS_LOCKATTRIBUTE, the column of the last one
                // wins.
                if (property.IsDefined("DMS_LOCKATTRIBUTE"))
                    list.LockAttribute = list[list.Count - 1].attrId;
            }
            return list;
        }
    }

    public partial class ViewMapper
    {
        /// <summary>
        /// Fills a view column's mapped properties from its Type and Name: environment columns (Type "Environment", the
        /// environment's id in FieldContext), file properties (Type "FileProperty"), else the schema's column mapping; its
        /// field's name (the mapping's, else the column's FieldName) as extended data "Name".
        /// </summary>
        internal static void MapColumn(RepositoryConnection connection, DMSSession dmsSession, IECInstance column)
        {
            // A missing Type or Name is treated as empty text, so lookups below never see null.
            string type = column.GetAsString("Type") ?? "";
            string name = column.GetAsString("Name") ?? "";
            // Extended data "Name" starts as FieldName, or as Name where that is absent; the
            // schema-mapping branch may overwrite it.
            column.ExtendedDataValueSetter["Name"] = column.GetAsString("FieldName") ?? name;
            // The environment branch gets the environment id as the text of FieldContext.
            if ("Environment" == type)
                SetEnvironmentViewColumnMappedPropertyArray(connection, dmsSession, column.GetAsString("FieldContext"), name, column);
            else if ("FileProperty" == type)
                SetFilePropertyViewColumnMappedPropertyArray(name, column);
            else
            {
                PropertyMapStruct mapping;
                // The key is Type followed directly by Name; for example, type "A" and name "B"
                // look up "AB". A missing mapping table or key throws instead of leaving the
                // column unmapped.
                if (null == s_mapping || !s_mapping.TryGetValue(type + name, out mapping))
                    throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, "No mapping for the view column {0} of type {1}", name, type));
                // A mapping that is not an array value is passed on as null.
                SetViewColumnMappedPropertyArray(mapping.propertyMapping as ECArrayValue, column);
                // A mapping's field name overrides the name set above; without one, FieldName or
                // Name stays.
                if (null != mapping.fieldName)
                    column.ExtendedDataValueSetter["Name"] = mapping.fieldName;
            }
        }

        /// <summary>The class of an environment ("Bentley_DMS_Dynamic:&lt;name&gt;", from the table "environments"); null where there is none.</summary>
        private static unsafe string CreateEnvironmentPath(RepositoryConnection connection, DMSSession dmsSession, int environmentId)
        {
            // The environment is looked up by id, and column 2 of its first row is its name. For
            // example, a row named "Civil" gives "Bentley_DMS_Dynamic:Civil", the class
            // UpdateSchema builds for it.
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("environments", "1=" + environmentId.ToString(CultureInfo.InvariantCulture));
            try
            {
                return Module1.aaApi_DmsDataBufferGetCount(rows) > 0 ? "Bentley_DMS_Dynamic:" + new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 2, 0)) : null;
            }
            finally
            {
                // The buffer is freed in finally, for both the found and the null case.
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }
    }
}
