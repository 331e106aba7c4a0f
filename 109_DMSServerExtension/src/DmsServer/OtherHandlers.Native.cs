// The halves of the other request handlers whose bodies were native: set members, monikers, settings, the audit
// trail, ODS classes and components, and the joins of relationships.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using DmsUtility;

namespace DMSServerExtension
{
    public partial class SetMemberRequestHandler
    {
        /// <summary>The members of the set document joined (through any relationship to DMSDocument), with the set's buffer.</summary>
        private ArrayListDataSupplier GetNestedReferenceKeys(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref DmsSetMemberBuffer setMemberBuffer)
        {
            // Only the first join whose instance is a DMSDocument is used: its key gives the
            // project and document ids, and the method returns after reading it. Joins of any
            // other class are skipped, and where none qualifies the result is null and the ref
            // buffer is left as it was.
            foreach (ArrayListDataSupplier joined in pResolvedJoins.Values)
            {
                IECInstance set = GetJoinInstance(joined);
                if (null == set || !set.ClassDefinition.Name.Equals("DMSDocument"))
                    continue;
                int projectId, documentId;
                DmsUtilities.ParseDocumentKey(set.InstanceId, out projectId, out documentId);
                // The new set member buffer replaces whatever the caller passed in, so the caller
                // gets back the buffer that the returned instances were read from.
                setMemberBuffer = new DmsSetMemberBuffer(m_dmsSession, projectId, documentId);
                // The count is cast to int only to size the list; every row of the buffer becomes
                // one instance, in buffer order.
                ArrayListDataSupplier members = new ArrayListDataSupplier((int)setMemberBuffer.GetCount());
                for (int i = 0; i < setMemberBuffer.GetCount(); i++)
                    members.Add(InstanceBuilder.CreateInstance(m_connection, m_dmsSession, setMemberBuffer, i, m_classInfo, m_selectCriteria ?? new SelectCriteria(), m_requestData.OperationContextData, m_requestData.Modifiers));
                return members;
            }
            return null;
        }

        /// <summary>
        /// Set members are read from the table "setmembers" through the shared table loader, which
        /// applies the criteria and resolved joins.
        /// </summary>
        private unsafe _DMSBUFFER* LoadSetMemberBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) =>
            LoadTableFromQuery("setmembers", whereCriteria, pResolvedJoins);
    }

    public partial class MonikerRequestHandler
    {
        /// <summary>
        /// The monikers that the criteria name: by URI of this data source (pw://&lt;data source&gt;/Documents/D{guid} a document's,
        /// .../P{guid} a folder's), by the document or folder joined through MonikerDocument or MonikerFolder, or by
        /// ObjectGuid and ObjectType (DMSDocument or DMSFolder); each with its object's GUID, type and URI.
        /// </summary>
        private ArrayListDataSupplier QueryMonikerInfo(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins)
        {
            // Monikers are collected from the criteria first and then from the joins, so one GUID
            // can appear twice when it is named both ways.
            ArrayListDataSupplier monikers = new ArrayListDataSupplier();
            string guid = null;
            // A null where clause is treated as having no expressions; only entries that are
            // Expressions are looked at.
            for (int i = 0; null != whereCriteria && i < whereCriteria.Count; i++)
            {
                Expression expression = whereCriteria[i] as Expression;
                if (null == expression)
                    continue;
                if (ExpressionEquals(expression.LeftSide, "URI"))
                {
                    string uri = expression.RightSideString ?? "";
                    // The prefix is built from this connection's location, so a URI of another
                    // data source never matches.
                    string documents = string.Format(CultureInfo.InvariantCulture, "pw://{0}/Documents/", m_connection.RepositoryIdentifier.Location);
                    Guid parsed;
                    // The letter right after the prefix picks the type and is skipped by the +1,
                    // so the rest must parse as a GUID. Braced text of the form CreateMoniker
                    // writes parses. A URI that is only the prefix, or whose rest is not a GUID,
                    // adds nothing.
                    if (uri.Length > documents.Length && uri.StartsWith(documents, StringComparison.OrdinalIgnoreCase) && Guid.TryParse(uri.Substring(documents.Length + 1), out parsed))
                        monikers.Add(CreateMoniker(parsed, 'D' == char.ToUpperInvariant(uri[documents.Length]) ? "DMSDocument" : "DMSFolder"));
                }
                else if (ExpressionEquals(expression.LeftSide, "ObjectGuid"))
                    guid = expression.RightSideString;
                else if (ExpressionEquals(expression.LeftSide, "ObjectType") && null != guid)
                {
                    // An ObjectType pairs only with the ObjectGuid that came before it in the
                    // criteria; the pending GUID is then cleared, so each ObjectGuid yields at
                    // most one moniker. new Guid throws a FormatException when the ObjectGuid text
                    // is not a GUID.
                    monikers.Add(CreateMoniker(new Guid(guid), expression.RightSideString));
                    guid = null;
                }
            }
            // Only forward joins of MonikerDocument or MonikerFolder contribute; the flag set here
            // decides both how each joined key is read and which type the moniker gets.
            foreach (KeyValuePair<JoinRelationId, ArrayListDataSupplier> join in resolvedJoins)
            {
                bool document = join.Key.Equals(new JoinRelationId("MonikerDocument", RelatedInstanceDirection.Forward));
                if (!document && !join.Key.Equals(new JoinRelationId("MonikerFolder", RelatedInstanceDirection.Forward)))
                    continue;
                foreach (IECInstance joined in join.Value.Items)
                {
                    // Joined keys whose object cannot be found, or has no GUID, come back as
                    // Guid.Empty and are dropped.
                    Guid objectGuid = GuidOf(joined.InstanceId, document);
                    if (Guid.Empty != objectGuid)
                        monikers.Add(CreateMoniker(objectGuid, document ? "DMSDocument" : "DMSFolder"));
                }
            }
            return monikers;
        }

        /// <summary>The GUID of a document or folder by its key, as the data source holds it; empty where there is none.</summary>
        private static unsafe Guid GuidOf(string key, bool document)
        {
            // A document key is split into project and document ids, while a folder key must be a
            // positive integer folder id. For example, the key "12" selects folder 12, and "0" or
            // "abc" returns Guid.Empty without touching the data source.
            int projectId = 0, documentId = 0;
            if (document)
                DmsUtilities.ParseDocumentKey(key, out projectId, out documentId);
            else if (!int.TryParse(key, NumberStyles.Integer, CultureInfo.InvariantCulture, out projectId) || projectId <= 0)
                return Guid.Empty;
            _DMSBUFFER* rows = document ? Module1.aaApi_SelectDocumentDataBuffer(projectId, documentId) : Module1.aaApi_SelectProjectDataBuffer(0, projectId);
            try
            {
                // An empty buffer or a null GUID pointer both give Guid.Empty, and the GUID column
                // depends on whether a document or a folder was selected.
                _GUID* guid = Module1.aaApi_DmsDataBufferGetCount(rows) > 0 ? Module1.aaApi_DmsDataBufferGetGuidProperty(rows, document ? DmsColumns.DocumentGuid : DmsColumns.ProjectGuid, 0) : null;
                return null == guid ? Guid.Empty : Utilities.ConvertLPCGUIDToGuid(guid);
            }
            finally
            {
                // The buffer is freed in finally, so it is released even on the early returns
                // inside the try.
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }

        private IECInstance CreateMoniker(Guid guid, string type)
        {
            IECInstance moniker = m_classInfo.CreateInstance();
            // The instance id and ObjectGuid use the plain hyphenated form, while the URI uses the
            // braced form, so the two texts for one GUID differ by the braces.
            moniker.InstanceId = guid.ToString("D");
            moniker.SetAsString("ObjectGuid", guid.ToString("D"));
            moniker.SetAsString("ObjectType", type);
            // Type DMSDocument gets the letter D and any other type gets P, which QueryMonikerInfo
            // reads back when it parses such a URI.
            moniker.SetAsString("URI", string.Format(CultureInfo.InvariantCulture, "pw://{0}/Documents/{1}{2}", m_connection.RepositoryIdentifier.Location, "DMSDocument" == type ? "D" : "P", guid.ToString("B")));
            return moniker;
        }
    }

    public partial class BuiltinClassRequestHandler
    {
        /// <summary>The settings instance: each property with a DMS_BUFFERCOLUMNID reads the setting of that id (text or number by its type).</summary>
        private unsafe ArrayListDataSupplier QuerySettings(Dictionary<JoinRelationId, ArrayListDataSupplier> relatedInstances)
        {
            IECInstance settings = m_classInfo.CreateInstance();
            // The single settings instance is keyed by the class name, so every query of this
            // class yields the same id.
            settings.InstanceId = m_classInfo.Name;
            foreach (IECProperty property in m_classInfo)
            {
                // Properties without a DMS_BUFFERCOLUMNID attribute, or with one that has no
                // VALUE, are left unset.
                IECInstance column = property.GetCustomAttributes("DMS_BUFFERCOLUMNID");
                if (null == column || column.GetPropertyValue("VALUE") == null)
                    continue;
                int settingId = column.GetPropertyValue("VALUE").IntValue;
                if (property.Type == Bentley.ECObjects.ECObjects.StringType)
                {
                    // A 4096-character buffer receives the setting text. The property is set only
                    // when the call returns nonzero and the text is not empty, so an empty or
                    // failed string setting leaves it null.
                    char[] text = new char[4096];
                    fixed (char* buffer = text)
                        if (0 != Module1.aaApi_GetStringSetting(settingId, buffer, text.Length) && 0 != *buffer)
                            settings[property.Name].StringValue = new string(buffer);
                    // String properties stop here; every other type falls through to the numeric
                    // setting.
                    continue;
                }
                // Boolean properties become true for any nonzero setting; every other non-string
                // type gets the integer as read.
                int value = Module1.aaApi_GetNumericSetting(settingId);
                if (property.Type == Bentley.ECObjects.ECObjects.BooleanType)
                    settings[property.Name].NativeValue = 0 != value;
                else
                    settings[property.Name].NativeValue = value;
            }
            // The result always holds exactly one instance.
            ArrayListDataSupplier result = new ArrayListDataSupplier(1);
            result.Add(settings);
            return result;
        }

        /// <summary>The connection's data source, user and server as an instance.</summary>
        private ArrayListDataSupplier QueryConnectionInfo(Dictionary<JoinRelationId, ArrayListDataSupplier> relatedInstances)
        {
            IECInstance info = m_classInfo.CreateInstance();
            // The connection's own id serves as the instance id, so each connection gets a
            // distinct info instance.
            info.InstanceId = m_connection.ConnectionID;
            SetIfDefined(info, "Datasource", m_connection.RepositoryIdentifier.Location);
            SetIfDefined(info, "UserName", m_connection.UserLabel);
            // The server reported is the machine this code runs on.
            SetIfDefined(info, "Server", Environment.MachineName);
            ArrayListDataSupplier result = new ArrayListDataSupplier(1);
            result.Add(info);
            return result;
        }

        private static void SetIfDefined(IECInstance instance, string property, string value)
        {
            // Setting a property the class does not declare is avoided by checking the class
            // definition first; undeclared names are skipped silently.
            if (null != instance.ClassDefinition[property])
                instance.SetAsString(property, value);
        }
    }

    public partial class AuditTrailRequestHandler
    {
        /// <summary>The records of the data source's audit trail (table "audittrail") that the criteria and joins select.</summary>
        private unsafe _DMSBUFFER* LoadAuditTrailRecordBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins) =>
            LoadTableFromQuery("audittrail", whereCriteria, pResolvedJoins);

        /// <summary>A user who is no longer in the data source, from its table "removedusers" (id, name); null where unknown.</summary>
        private unsafe IECInstance SelectRemovedUser(RelatedClassSpecifier relatedClass, int userId)
        {
            // Rows are filtered by the user id as in the other "1=" filters; the first row
            // supplies the name from column 2.
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("removedusers", "1=" + userId.ToString(CultureInfo.InvariantCulture));
            try
            {
                // A user with no row yields null rather than an empty instance.
                if (Module1.aaApi_DmsDataBufferGetCount(rows) <= 0)
                    return null;
                // The instance belongs to the related class of the specifier, with the numeric
                // user id as its id.
                IECInstance user = relatedClass.RelatedClass.CreateInstance();
                user.InstanceId = userId.ToString(CultureInfo.InvariantCulture);
                user.SetAsString("Name", new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 2, 0)));
                return user;
            }
            finally
            {
                // The buffer is freed in finally, covering both the null return and the built
                // instance.
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }
    }

    public partial class OdsRequestHandler
    {
        /// <summary>The ODS instances of the class (and the classes below it) that the criteria select.</summary>
        private unsafe ArrayListDataSupplier ExecuteODSQuery(WhereCriteria whereCriteria)
        {
            // The ODS layer is initialized for this connection before any class lookup.
            ODSApi.Initialize(m_connection);
            ArrayListDataSupplier results = new ArrayListDataSupplier();
            void* odsClass = ODSApi.GetOdsClassByECName(m_classInfo.Name);
            // An EC class with no ODS counterpart yields an empty result, not null.
            if (null == odsClass)
                return results;
            // A null id list means the criteria name no instance ids, and then every row passes
            // this test.
            List<string> ids = InstanceIdsOf(whereCriteria);
            // The class itself comes first, followed by each derived class found in the schema;
            // rows are read class by class in that order.
            List<int> classes = new List<int> { Module1.aaOApi_GetClassId(odsClass) };
            foreach (InstanceBuilder.OdsClassInfo derived in InstanceBuilder.getDerivedClasses(odsClass, m_classInfo.Schema))
                classes.Add(Module1.aaOApi_GetClassId(derived.odsClass));
            foreach (int classId in classes)
            {
                // A derived class whose EC name is not in the schema is built as the queried
                // class, so its rows still appear with the properties that class declares.
                IECClass ecClass = m_classInfo.Schema.GetClass(ODSApi.GetOdsClassECName(classId)) ?? m_classInfo;
                foreach (ODSApi.OdsInstanceRow row in ODSApi.ReadInstances(classId))
                {
                    IECInstance instance = ODSApi.ToInstance(ecClass, row);
                    // An instance is kept when its id is among the named ids (or no ids were
                    // named) and it also passes the remaining criteria.
                    if ((null == ids || ids.Contains(instance.InstanceId)) && PassesCriteria(instance, whereCriteria))
                        results.Add(instance);
                }
            }
            return results;
        }
    }

    public partial class ODSApi
    {
        /// <summary>An ODS instance row as an instance of its class: the ODS instance's id, its values by property name.</summary>
        internal static IECInstance ToInstance(IECClass ecClass, OdsInstanceRow row)
        {
            // The id is the ODS instance id in invariant digits, so it matches the ids that
            // GetDocumentComponents and the ODS tree code write.
            IECInstance instance = ecClass.CreateInstance();
            instance.InstanceId = row.InstanceId.ToString(CultureInfo.InvariantCulture);
            foreach (KeyValuePair<string, string> value in row.Values)
            {
                // Values whose name the class does not declare are dropped; every kept value is
                // written as a string.
                if (null != ecClass[value.Key])
                    instance[value.Key].StringValue = value.Value;
            }
            return instance;
        }
    }

    public partial class IndexedComponentsHandler
    {
        /// <summary>The ODS instances (components) whose document is the one with this GUID.</summary>
        private unsafe ArrayListDataSupplier GetDocumentComponents(_GUID* docGuid)
        {
            // The GUID is compared in braced form with case ignored, matching the form held in the
            // row's DocumentGuid.
            string guid = Utilities.ConvertLPCGUIDToGuid(docGuid).ToString("B");
            ArrayListDataSupplier components = new ArrayListDataSupplier();
            foreach (ODSApi.OdsInstanceRow row in ODSApi.ReadInstances(0))
            {
                if (!string.Equals(row.DocumentGuid, guid, StringComparison.OrdinalIgnoreCase))
                    continue;
                // Rows whose class has no EC name, or no class in the schema, or any row when
                // there is no schema, are skipped and not returned as bare instances.
                IECClass ecClass = m_pSchema?.GetClass(ODSApi.GetOdsClassECName(row.ClassId) ?? "");
                if (null != ecClass)
                    components.Add(ODSApi.ToInstance(ecClass, row));
            }
            return components;
        }
    }

    public partial class RelationshipRequestHandler
    {
        /// <summary>
        /// The related instances through the relationship: forward, the instance whose id the row's column (named by the
        /// relationship's constraint) holds; backward, the related class's instances that relate forward to this one.
        /// </summary>
        protected unsafe ArrayListDataSupplier SelectDmsBufferJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            // Forward, the related id is read from this row's own buffer; backward, a fresh query
            // is run against the related class.
            if (RelatedInstanceDirection.Forward == m_relatedClass.RelatedDirection)
            {
                bool isGuid = false;
                // The cache gives the column that holds the related id and reports whether that
                // column holds a GUID.
                int column = ClassCustomAttributeCache.GetCachedRelatedClassColumnId(m_relatedClass, &isGuid);
                // A missing column or a GUID column gives null, since only a numeric id can be
                // looked up by id.
                if (column <= 0 || isGuid)
                    return null;
                int relatedId = resultSet.GetNumericProperty(column, (uint)index);
                // Ids of zero or below give null; any other id is queried directly.
                return relatedId <= 0 ? null : ExecuteQueryByAddingId(null, relatedId);
            }
            WhereCriteria related = new WhereCriteria();
            WhereCriteria back = new WhereCriteria();
            back.Add(new ECInstanceIdExpression(resultInstance.InstanceId));
            // The backward case is rewritten as a forward relation: related-class instances whose
            // forward relationship leads to the instance with this id, with the parent class as
            // the other end.
            related.Add(new RelatedCriterion(new RelatedClassSpecifier(m_relatedClass.RelationshipClass, RelatedInstanceDirection.Forward, m_parentClassInfo), back));
            return ExecuteQuery(m_relatedClass.RelatedClass, m_selectCriteria, related);
        }

        /// <summary>The document's environment: its attributes (attr.* of the data source) as an instance of the environment class.</summary>
        protected unsafe ArrayListDataSupplier SelectEnvironmentJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            IECClass environment = m_relatedClass.RelatedClass;
            int projectId, documentId;
            // The instance id is treated as a document key; its project and document ids address
            // the attributes.
            DmsUtilities.ParseDocumentKey(resultInstance.InstanceId, out projectId, out documentId);
            IECInstance sheet = environment.CreateInstance();
            // The sheet id is built from the same project and document with sheet number 1 and the
            // ordinary attribute marker.
            sheet.InstanceId = DmsUtilities.CreateAttributeSheetKey(projectId, documentId, 1, DocumentCodeMarker.OrdinaryAttributes);
            foreach (IECProperty property in environment)
            {
                // Each property of the environment class is looked up as a document attribute of
                // the same name; null or empty values leave the property unset.
                char* value = Module1.aaApi_GetDocumentAttribute(projectId, documentId, property.Name);
                if (null != value && 0 != *value)
                    sheet[property.Name].StringValue = new string(value);
            }
            ArrayListDataSupplier result = new ArrayListDataSupplier(1);
            result.Add(sheet);
            return result;
        }

        /// <summary>The views of a folder.</summary>
        protected ArrayListDataSupplier SelectFolderViewJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance) => SelectDmsBufferJoinData(resultSet, index, resultInstance);

        /// <summary>The items of a custom folder.</summary>
        protected ArrayListDataSupplier SelectCustomFolderItemsJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance) => SelectDmsBufferJoinData(resultSet, index, resultInstance);

        /// <summary>The properties of a document's file (its size and when it changed) as an instance of the file properties class.</summary>
        protected unsafe ArrayListDataSupplier SelectFilePropertyJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(resultInstance.InstanceId, out projectId, out documentId);
            // A 4096-character buffer receives the storage path; a failed lookup returns null, not
            // an empty instance.
            char[] path = new char[4096];
            fixed (char* buffer = path)
            {
                if (0 == Module1.aaApi_GetDocumentStoragePath(projectId, documentId, buffer, path.Length))
                    return null;
                FileInfo file = new FileInfo(new string(buffer));
                IECInstance properties = m_relatedClass.RelatedClass.CreateInstance();
                properties.InstanceId = resultInstance.InstanceId;
                // The size is written only when the class declares it, and it is 0 when no file
                // exists at the path.
                if (null != properties.ClassDefinition["Prop_FileSize"])
                    properties["Prop_FileSize"].NativeValue = file.Exists ? file.Length : 0L;
                // The modification time is set only for an existing file, in UTC; otherwise it
                // stays unset.
                if (null != properties.ClassDefinition["Prop_FileModified"] && file.Exists)
                    properties["Prop_FileModified"].NativeValue = file.LastWriteTimeUtc;
                ArrayListDataSupplier result = new ArrayListDataSupplier(1);
                result.Add(properties);
                return result;
            }
        }

        /// <summary>The audit trail records of a document or folder: those whose object GUID (column 4) is its GUID.</summary>
        protected unsafe ArrayListDataSupplier SelectAuditTrailJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            // The parent class decides the GUID column: a DMSDocument parent uses the document
            // GUID, and any other parent uses the folder GUID.
            int column = m_parentClassInfo.Name.Equals("DMSDocument") ? DmsColumns.DocumentGuid : DmsColumns.ProjectGuid;
            // Guid.ToString() gives the hyphenated form without braces, so ObjectGuid is matched
            // against that text.
            string guid = Utilities.ConvertLPCGUIDToGuid(resultSet.GetGuidProperty(column, (uint)index)).ToString();
            WhereCriteria criteria = new WhereCriteria();
            criteria.Add(new Expression(RelationalOperator.EQ, "ObjectGuid", guid));
            // The related class is queried with only this equality criterion plus the original
            // select criteria.
            return ExecuteQuery(m_relatedClass.RelatedClass, m_selectCriteria, criteria);
        }
    }

    internal partial class MonikerJoinEntry
    {
        public MonikerJoinEntry(IECInstance instance, int id, string guid, string type)
            : base(id, guid, type)
        {
            // The instance is stored beside the id, GUID and type that the base constructor takes.
            Instance = instance;
        }
    }

    internal partial class ChklSetAccessor
    {
        /// <summary>Takes over a check-out location set of the DMS server API.</summary>
        public unsafe ChklSetAccessor(DMSSession dmsSession, void* chklSet)
            : base(dmsSession)
        {
            // The pointer is kept as given; the accessor does not copy the set.
            m_chklSet = chklSet;
        }
    }
}
