// Own classes of the DMS server extension whose declarations were missing: the DMS objects that commit an instance's
// changes to the data source through the DMS server API, the per-connection cache, queries the view retrievers run,
// and the names that the view mapping uses.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>An object of the data source that an instance's changes are committed to.</summary>
    public abstract class DMSInstance
    {
        /// <summary>The status of a commit that the server refused.</summary>
        public const int CommitFailed = 50010;

        protected DMSInstance(RepositoryConnection connection, IECInstance instance)
        {
            Connection = connection;
            Instance = instance;
        }

        protected RepositoryConnection Connection { get; }
        protected IECInstance Instance { get; }

        /// <summary>Writes the instance to the data source; 0 on success, else the server's status.</summary>
        public abstract int Commit(string comments, IExtendedParameters contextData);

        /// <summary>The value of a property that is set, else null.</summary>
        protected string Value(string propertyName)
        {
            IECPropertyValue value = Instance.ClassDefinition[propertyName] == null ? null : Instance.GetPropertyValue(propertyName);
            return null == value || value.IsNull ? null : value.StringValue;
        }

        /// <summary>The id of the folder the instance is related to through a relationship (forward), -1 where none.</summary>
        protected int RelatedFolderId(string relationshipName)
        {
            IECRelationshipClass relationship = Instance.ClassDefinition.Schema?[relationshipName] as IECRelationshipClass;
            foreach (IECInstance folder in Instance.GetRelationshipInstances().GetRelatedInstances(relationship, RelatedInstanceDirection.Forward, null))
            {
                int id;
                if (int.TryParse(folder.InstanceId, out id))
                    return id;
            }
            return -1;
        }

        /// <summary>Whether the instance is one to be inserted (a template, or an id that names no object yet).</summary>
        protected bool IsNew => Instance.ExtendedData.GetValueAs<bool>("PWTemplateInstance", false) || "NewInstance" == Instance.InstanceId
            || null == Instance.InstanceId || Instance.InstanceId == "-1" || Instance.InstanceId.EndsWith("_-1", StringComparison.Ordinal);
    }

    /// <summary>A document: inserted into its parent folder (DocumentParent) with the file the instance is backed by, or its name and description changed.</summary>
    public class DMSDocument : DMSInstance
    {
        private readonly WriteModifiers m_writeModifiers;

        public DMSDocument(RepositoryConnection connection, IECInstance instance, WriteModifiers writeModifiers)
            : base(connection, instance)
        {
            m_writeModifiers = writeModifiers;
        }

        public override int Commit(string comments, IExtendedParameters contextData)
        {
            if (IsNew)
            {
                int folderId = RelatedFolderId("DocumentParent");
                if (folderId <= 0 && null != Instance.InstanceId && Instance.InstanceId.Contains("_"))
                    int.TryParse(Instance.InstanceId.Split('_')[0], out folderId);
                string fileName = Value("FileName") ?? Value("Name");
                string localFile = null;
                FileBackedDescriptor descriptor;
                if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(Instance.ExtendedData, out descriptor))
                    localFile = Path.Combine(new FileResourceManager(Connection).WorkingDirectory, descriptor.RelativePath);
                int documentId = Module1.aaApi_CreateDocument(folderId, fileName, Value("Name") ?? fileName, Value("Description"), localFile);
                if (0 == documentId)
                    return CommitFailed;
                Instance.InstanceId = DmsUtilities.CreateDocumentKey(folderId, documentId);
                Instance.ExtendedDataValueSetter.Remove("PWTemplateInstance");
                return 0;
            }
            int projectId, docId;
            DmsUtilities.ParseDocumentKey(Instance.InstanceId, out projectId, out docId);
            return 0 != Module1.aaApi_ModifyDocument(projectId, docId, Value("Name"), Value("Description")) ? 0 : CommitFailed;
        }
    }

    /// <summary>A folder: inserted below its parent (FolderParent; none: the top level), or its name and description changed.</summary>
    public class DMSFolder : DMSInstance
    {
        public DMSFolder(RepositoryConnection connection, IECInstance instance)
            : base(connection, instance)
        {
        }

        public override int Commit(string comments, IExtendedParameters contextData)
        {
            if (IsNew)
            {
                int folderId = Module1.aaApi_CreateProject(Math.Max(0, RelatedFolderId("FolderParent")), Value("Name"), Value("Description"));
                if (0 == folderId)
                    return CommitFailed;
                Instance.InstanceId = folderId.ToString(CultureInfo.InvariantCulture);
                Instance.ExtendedDataValueSetter.Remove("PWTemplateInstance");
                return 0;
            }
            return 0 != Module1.aaApi_ModifyProject(int.Parse(Instance.InstanceId, CultureInfo.InvariantCulture), Value("Name"), Value("Description")) ? 0 : CommitFailed;
        }
    }

    /// <summary>A record of the audit trail, appended to the data source's table "audittrail".</summary>
    public class DMSAuditTrailRecord : DMSInstance
    {
        public DMSAuditTrailRecord(RepositoryConnection connection, IECInstance instance)
            : base(connection, instance)
        {
        }

        public override int Commit(string comments, IExtendedParameters contextData)
        {
            string key = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            string line = string.Join("\t", new[] { key, Connection.UserLabel ?? "", Value("ObjectType") ?? "0", Value("ObjectGuid") ?? "-", Value("Action") ?? "0",
                comments ?? Value("Comment") ?? "", "0", "0", Value("Text") ?? "", "-" });
            return 0 != Module1.aaApi_TableReplaceRow("audittrail", key + "\t" + Guid.NewGuid().ToString(), line) ? 0 : CommitFailed;
        }
    }

    /// <summary>A user: its row (id, name, description) of the data source's table "users".</summary>
    public class DMSUser : DMSInstance
    {
        public DMSUser(RepositoryConnection connection, IECInstance instance)
            : base(connection, instance)
        {
        }

        public override int Commit(string comments, IExtendedParameters contextData)
        {
            string line = string.Join("\t", new[] { Instance.InstanceId, Value("Name") ?? "", Value("Description") ?? "" });
            return 0 != Module1.aaApi_TableReplaceRow("users", Instance.InstanceId, line) ? 0 : CommitFailed;
        }
    }

    /// <summary>A document's attribute sheet: each value set becomes the document's attribute of that name.</summary>
    public class DMSAttributeSheet : DMSInstance
    {
        public DMSAttributeSheet(RepositoryConnection connection, IECInstance instance)
            : base(connection, instance)
        {
        }

        public override int Commit(string comments, IExtendedParameters contextData)
        {
            int projectId, documentId, sheetId;
            if (!DmsUtilities.TryParseDocumentAttributeSheetKey(Instance.InstanceId, out projectId, out documentId, out sheetId))
                return CommitFailed;
            foreach (IECProperty property in Instance.ClassDefinition)
            {
                IECPropertyValue value = Instance.GetPropertyValue(property.Name);
                if (null != value && 0 == Module1.aaApi_SetDocumentAttribute(projectId, documentId, property.Name, value.IsNull ? "" : value.StringValue))
                    return CommitFailed;
            }
            return 0;
        }
    }

    /// <summary>An environment (a class of attribute sheets): a row of the data source's table "environments" (id, name, attributes).</summary>
    public class DMSEnvironment
    {
        private readonly IECClass m_class;

        public DMSEnvironment(DMSSession session, IECClass environmentClass)
        {
            m_class = environmentClass;
        }

        public unsafe bool Exists()
        {
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("environments", "2=" + m_class.Name);
            try
            {
                return Module1.aaApi_DmsDataBufferGetCount(rows) > 0;
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }

        /// <summary>Adds the environment with the class's properties as its attributes.</summary>
        public unsafe void Create()
        {
            int id = 1;
            _DMSBUFFER* rows = Module1.aaApi_SelectTable("environments");
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(rows); i++)
                    id = Math.Max(id, Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 1, i) + 1);
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
            List<string> attributes = new List<string>();
            foreach (IECProperty property in m_class)
                attributes.Add(property.Name);
            string key = id.ToString(CultureInfo.InvariantCulture);
            Module1.aaApi_TableReplaceRow("environments", key, key + "\t" + m_class.Name + "\t" + string.Join(",", attributes));
        }
    }

    /// <summary>The extension's cache of one connection: the generations of its document and folder data, raised when they change.</summary>
    public class DmsCache
    {
        private const string Key = "DMSServerExtension.DmsCache";

        public static DmsCache Get(RepositoryConnection connection)
        {
            lock (connection)
            {
                DmsCache cache = connection.ExtendedData.GetValueAs<DmsCache>(Key, null);
                if (null == cache)
                    connection.ExtendedDataValueSetter[Key] = cache = new DmsCache();
                return cache;
            }
        }

        /// <summary>Raised each time the documents change; cached document data of an older generation is stale.</summary>
        public int DocumentGeneration { get; private set; }

        /// <summary>Raised each time the folders change.</summary>
        public int ProjectGeneration { get; private set; }

        public void OutdateDocumentCache() => DocumentGeneration++;
        public void OutdateProjectCache() => ProjectGeneration++;
    }

    /// <summary>Queries that the view retrievers and the field triggers run against the data source.</summary>
    public static class DMSQueryExecutor
    {
        /// <summary>
        /// The value that a triggered field gets: the trigger's template with each $(Name) replaced by the context's value
        /// of that name, cut to the field's length; null where the field has no trigger.
        /// </summary>
        public static string GetTriggeredFieldValue(RepositoryConnection connection, string triggeredFieldName, System.Collections.IDictionary attributeContext,
            int triggerType, string trigger, bool codePlaceholder, int maxLength)
        {
            if (string.IsNullOrEmpty(trigger))
                return null;
            string value = System.Text.RegularExpressions.Regex.Replace(trigger, @"\$\(([^)]+)\)",
                match => null != attributeContext && attributeContext.Contains(match.Groups[1].Value) ? Convert.ToString(attributeContext[match.Groups[1].Value], CultureInfo.InvariantCulture) : "");
            return maxLength > 0 && value.Length > maxLength ? value.Substring(0, maxLength) : value;
        }

        /// <summary>How many links point at an object: rows of the table "links" (table id, object id, ...).</summary>
        public static unsafe int GetLinkCount(RepositoryConnection connection, int objectId, int tableId)
        {
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("links", string.Format(CultureInfo.InvariantCulture, "1={0};2={1}", tableId, objectId));
            try
            {
                return Math.Max(0, Module1.aaApi_DmsDataBufferGetCount(rows));
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }

        /// <summary>The class a saved query searches: column 6 of its row (DMSDocument where it names none).</summary>
        public static unsafe string GetSavedQueryTargetClass(RepositoryConnection connection, string savedQueryId)
        {
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("DMSSavedQuery", "1=" + savedQueryId);
            try
            {
                string target = Module1.aaApi_DmsDataBufferGetCount(rows) > 0 ? new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 6, 0)) : null;
                return string.IsNullOrEmpty(target) ? "DMSDocument" : target;
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }
    }

    /// <summary>The classes that view columns of environments are shown through.</summary>
    public static class RelationshipClassHelper
    {
        public const string DocumentClassName = "DMSDocument";
        public const string EnvironmentClassName = "DocumentEnvironment";
    }

    /// <summary>The static DMS schema as the add-ins name it: the schema and its folder class.</summary>
    public static class AddInDmsSchema
    {
        public const string Name = "Bentley_DMS";

        public static class FolderSchema
        {
            public const string EcSchemaName = "DMSFolder";
        }
    }

    /// <summary>Switches to the credentials of the process (the host hands one in a connection's extended data).</summary>
    public interface ICredentialsSwitch
    {
        IDisposable GetCredentialsScope();
    }

    /// <summary>Finds an instance of the same class with the same id.</summary>
    public class FindInstance
    {
        private readonly IECInstance m_instance;

        public FindInstance(IECInstance instance)
        {
            m_instance = instance;
        }

        public bool Predicate(IECInstance other) => other.InstanceId == m_instance.InstanceId && other.ClassDefinition.Name == m_instance.ClassDefinition.Name;
    }
}
