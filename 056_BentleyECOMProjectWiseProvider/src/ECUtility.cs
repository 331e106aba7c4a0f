using System;
using System.Collections.Generic;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Schema.Class;
using Bentley.EC.Persistence;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using System.Text;
using Bentley.ECOM.ProjectWiseProvider.Resources;
using System.Globalization;
using System.Text.RegularExpressions;
using Bentley.EC.Presentation.Navigation;
using Bentley.ECSystem.Operations;
using Bentley.EC.Persistence.Operations;
using Bentley.Collections;
using Bentley.ECObjects.Instance.Value;
using System.Xml.Serialization;



namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// Utility class that contains common functions that may be needed by classes of a given provider.
    /// </summary>
    public static class Utility
        {
        #region private constants

        /// <summary>
        /// A feature is a field that is dynamically added to a class based on a ECInstance that implements the DMSEnvironmentAttributeDefDefinition ECClass
        /// This string is the startto Prefix for the name of the dynamically added field.
        /// The seccond part of the field name should be the value of the Name field of the DMSAttributeDef ECInstance
        /// Using the Prefix will allow the same class to support different tables in the DB that hold the data
        /// </summary>
        private const string ATTRIBUTE_FIELD_NAME_PREFIX = "Env_";
        internal const string KEY_INTERFACE_LAYOUT_ID = "Interface";
        internal const string KEY_CONTEXT_NODE_KEY = "ContextNodeKey";
        #endregion

        /// <summary>
        /// Gets a path pattern that can be used to access a mapped property using the PropertyAccessor class
        /// </summary>
        /// <param name="dmsViewColumn">A "DMSViewColumn" instance</param>
        /// <param name="displayClass">Full name of a display ECClass whose property the dmsViewColumn is mapped to</param>
        /// <param name="propertyAccessor">A resulting property accessor path</param>
        /// <param name="propertyAccessorSyntax">A resulting property accessor pattern's syntax</param> 
        public static void ConvertDMSViewColumnToPropertyAccessor(IECInstance dmsViewColumn, string displayClass, ref string propertyAccessor, ref string propertyAccessorSyntax)
            {
            if (dmsViewColumn.ClassDefinition.Name != "DMSViewColumn")
                throw new ArgumentException("dmsViewColumn must be an instance of DMSViewColumn", "dmsViewColumn");
            propertyAccessor = "";
            propertyAccessorSyntax = "ECExpression";
            IECArrayValue mappedPropertyArray = dmsViewColumn["MappedPropertyArray"] as IECArrayValue;
            if (null == mappedPropertyArray)
                return;
            IECStructValue mappedProperty = null;
            int mappedPropertyIndex;
            for (mappedPropertyIndex = 0; mappedPropertyIndex < mappedPropertyArray.Count; mappedPropertyIndex++)
                {
                if (displayClass == mappedPropertyArray.GetPropertyValue(String.Format("[{0}].{1}", mappedPropertyIndex, "DisplayClass")).StringValue)
                    {
                    mappedProperty = mappedPropertyArray[mappedPropertyIndex] as IECStructValue;
                    break;
                    }
                }
            if (null == mappedProperty)
                return;
            IECArrayValue relationshipPathArray = mappedProperty["RelationshipPath"] as IECArrayValue;
            IECStructValue relationshipPath = null;
            if (null != relationshipPathArray)
                {
                for (int relationshipPathIndex = 0; relationshipPathIndex < relationshipPathArray.Count; relationshipPathIndex++)
                    {
                    relationshipPath = relationshipPathArray[relationshipPathIndex] as IECStructValue;
                    propertyAccessor += (propertyAccessor.Length == 0 ? "" : ".") + relationshipPath["RelationshipClass"].StringValue + ":" + relationshipPath["Direction"].StringValue + ":" + relationshipPath["ToClass"].StringValue;
                    }
                }
            propertyAccessor += (propertyAccessor.Length == 0 ? "" : ".") + mappedProperty["Property"].StringValue;
            }

        public static string[] GetDMSViewColumnSupportedClasses(IECInstance dmsViewColumn)
            {
            if (dmsViewColumn.ClassDefinition.Name != "DMSViewColumn")
                throw new ArgumentException("dmsViewColumn must be an instance of DMSViewColumn", "dmsViewColumn");
            IECArrayValue mappedPropertyArray = dmsViewColumn["MappedPropertyArray"] as IECArrayValue;
            string[] classes = new string[mappedPropertyArray.Count];
            for (int mappedPropertyIndex = 0; mappedPropertyIndex < mappedPropertyArray.Count; mappedPropertyIndex++)
                classes[mappedPropertyIndex] = mappedPropertyArray.GetPropertyValue(String.Format("[{0}].{1}", mappedPropertyIndex, "DisplayClass")).StringValue;
            return classes;
            }

        /// <summary>
        /// Gets a value indicating whether the specified key is a ProjectWise provider key
        /// </summary>
        /// <param name="key">A ECTypedKey instance to test</param>
        public static bool IsProjectWiseKey(ECTypedKey key)
            {
            if (null == key)
                return false;
            if (null != key.SchemaName)
                {
                if (key.SchemaName.StartsWith("Bentley_DMS") || key.SchemaName.StartsWith("Bentley_DMS_Dynamic"))
                    return true;
                }
            if (null != key.TypeSystem)
                {
                if ("pwgui" == key.TypeSystem)
                    return true;
                }
            return false;
            }

        /// <summary>
        /// Creates a collection of key-colon pairs by parsing a specified string
        /// </summary>
        /// <param name="paramString">A search string to parse in the following form: pseudo-URL formatted key-value pairs separated with the ";" symbol, which should be escaped with "\" symbol. Example: name1=value1;name2=value2;name3=value3.</param>
        public static Dictionary<String, String> ParseSearchCriteria(String paramString)
            {
            Dictionary<String, String> result = new Dictionary<String, String>();
            int index = 0;
            StringBuilder sb = new StringBuilder();
            string key = "";

            for (; index < paramString.Length; index++)
                {
                char c = paramString[index];
                switch (c)
                    {
                    case '\\':
                        if (paramString.Length - 1 == index) //same as (index == paramString.Length - 1)
                            {
                            throw new Exception("Provided Search string has invalid format");
                            }
                        sb.Append(paramString[++index]);
                        break;
                    case '=':
                        key = sb.ToString();
                        sb = new StringBuilder();
                        break;
                    case ';':
                        result[key] = sb.ToString();
                        sb = new StringBuilder();
                        break;
                    default:
                        sb.Append(paramString[index]);
                        break;
                    }
                }

            if (0 < sb.Length)//same as if (sb.Length > 0)
                {
                result[key] = sb.ToString();
                }
            return result;
            }

        /// <summary>
        /// Creates a search key using a specified search criteria
        /// </summary>
        /// <param name="criteria">A collection of key-value pairs (to build a search string)</param>
        public static ECTypedKey CreateSearchKey(Dictionary<String, String> criteria)
            {
            List<string> parameterList = new List<string>();
            Regex regEx = new Regex("([\\\\;=])");
            foreach (KeyValuePair<string, string> parameter in criteria)
                {
                string escKey = regEx.Replace(parameter.Key, "\\$1");
                string escVal = regEx.Replace(parameter.Value, "\\$1");
                parameterList.Add(string.Format("{0}={1}", escKey, escVal));
                }
            string query = string.Join(";", parameterList.ToArray());
            return new ECTypedKey("pwgui", "DMSSearch", query);
            }

        /// <summary>
        /// Creates a custom search key using a collection of queries which are saved to an extended parameters collection
        /// </summary>
        /// <param name="queries">A collection of queries</param>
        /// <param name="extendedParameters">An extended parameters collection to use to save queries in</param>
        /// <returns>A search key</returns>
        public static ECTypedKey CreateCustomSearchKey(IEnumerable<ECQuery> queries, IExtendedParameters extendedParameters)
            {
            if (null == extendedParameters)
                throw new ArgumentNullException("extendedParameters");
            string id = System.Guid.NewGuid().ToString();
            extendedParameters[id] = queries;
            return new ECTypedKey("pwgui", "DMSCustomSearch", id);
            }

        /// <summary>
        /// Gets the field name of an environment attribute
        /// </summary>
        public static string GetAttributeFieldName(string name)
            {
            string attributeName = name;
            ECNameValidation.EncodeToValidName(ref attributeName);
            return String.Format("{0}{1}", ATTRIBUTE_FIELD_NAME_PREFIX, attributeName);
            }

        /// <summary>
        /// Converts a name of a dynamically added (i.e. features) field into a property name
        /// </summary>
        /// <param name="name"></param>
        public static string ConvertAttributeFieldNameToPropertyName(string name)
            {
            if (null == name)
                throw new ArgumentNullException("name");
            if (!name.StartsWith(ATTRIBUTE_FIELD_NAME_PREFIX))
                throw new ArgumentException("name");
            return name.Substring(ATTRIBUTE_FIELD_NAME_PREFIX.Length);
            }

        /// <summary>
        /// Gets a where criteria that will match class that could be contained in an environment
        /// </summary>
        public static WhereCriteria GetViewCriteria(IECSchema staticSchema, ECTypedKey key)
            {
            WhereCriteria criteria = new WhereCriteria();

            WhereCriterion keyCriterion = new ECKeyExpression(new ECKey[] { key });
            switch (key.ClassName)
                {
                case "DMSDocument":
                    keyCriterion = ECQueryHelper.WhereRelatedExpressions(criteria, staticSchema, "DocumentParent", RelatedInstanceDirection.Backward, "DMSDocument", new WhereCriterion[] { keyCriterion });
                    AddFolderViewCriteria(criteria, staticSchema, keyCriterion);
                    break;
                case "DMSFolder":
                    AddFolderViewCriteria(criteria, staticSchema, keyCriterion);
                    break;
                case "DMSSearch":
                case "DMSCustomSearch":
                    ECQueryHelper.WhereRelatedExpressions(criteria, staticSchema, "SQueryView", RelatedInstanceDirection.Backward, "DMSSavedQuery", new WhereCriterion[] { new ECInstanceIdExpression(new string[] { "0" }) });
                    break;
                case "DMSSavedQuery":
                    ECQueryHelper.WhereRelatedExpressions(criteria, staticSchema, "SQueryView", RelatedInstanceDirection.Backward, "DMSSavedQuery", new WhereCriterion[] { keyCriterion });
                    break;
                case "DMSCustomFolder":
                    ECQueryHelper.WhereRelatedExpressions(criteria, staticSchema, "CustomFolderView", RelatedInstanceDirection.Backward, "DMSCustomFolder", new WhereCriterion[] { keyCriterion });
                    break;
                }
            return criteria;
            }

        internal static void AddFolderViewCriteria(WhereCriteria criteria, IECSchema staticSchema, WhereCriterion folderCriterion)
            {
            ECQueryHelper.WhereRelatedExpressions(criteria, staticSchema, "FolderView", RelatedInstanceDirection.Backward, "DMSFolder", new WhereCriterion[] { folderCriterion });
            }

        internal static ECPluginIdentifier GetECPluginIdentifier(ECSession session)
            {
            if (null == session)
                CommonResources.Culture = CultureInfo.CurrentUICulture;
            else
                CommonResources.Culture = session.UICulture;
            return new ECPluginIdentifier("Bentley.ECOM.ProjectWiseProvider", CommonResources.ProviderName);
            }

        /// <summary>
        /// Creates a node that service as a dummy container of environment attribute for the purpose of creating new (to-be-persisted) environment instances
        /// </summary>
        /// <param name="environmentClass">An environment ECClass</param>
        /// <param name="interfaceLayoutId">An "Interface Layout" identifier</param>
        /// <param name="contextKey">An context instance key, contextualizing the environment instance, namely a container folder's or ECClass' key</param>
        public static NavNode CreateEnvironmentAttributesLayoutNode(IECClass environmentClass, string interfaceLayoutId, ECTypedKey contextKey)
            {
            ECTypedKey nodeKey = GetNewObjectKey(environmentClass, null);
            NavNode result = new NavNode(nodeKey);
            result.ExtendedDataValueSetter[KEY_INTERFACE_LAYOUT_ID] = interfaceLayoutId;
            result.ExtendedDataValueSetter[KEY_CONTEXT_NODE_KEY] = contextKey;
            return result;
            }

        private static IECSchema GetStaticSchema(RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            PersistenceService service = PersistenceServiceFactory.GetService();
            return service.LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.LatestReadCompatible);
            }

        private static ECTypedKey GetNewObjectKey(IECClass objectClass, IExtendedParameters extendedParameters)
            {
            ECTypedKey result = null;
            //retrieve the key (if previously created)
            string keyName = "NewInstance_" + objectClass.Name;
            if (null != extendedParameters)
                {
                if (extendedParameters.TryGetValueAs(keyName, out result))
                    return result;
                }
            result = new ECTypedKey(Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, objectClass.Schema.Name, objectClass.Name, "NewInstance");
            if (null != extendedParameters)
                {
                extendedParameters[keyName] = result;
                }
            return result;
            }

        /// <summary>
        /// Gets a new document instance
        /// </summary>
        /// <param name="connection">A repository connection</param>
        /// <param name="extendedParameters"></param>
        /// <returns>A new IECInstance instance that has DMSDocument class and will contain a newly added document if the instance is saved</returns>
        public static ECTypedKey GetNewDocumentKey(RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            IECSchema staticSchema = GetStaticSchema(connection, extendedParameters);
            return GetNewObjectKey(staticSchema["DMSDocument"], extendedParameters);
            }

        /// <summary>
        /// Gets a value indicating whether the specified key is a key of a new document instance
        /// </summary>
        /// <param name="key">A key to test</param>
        public static bool IsNewDocumentKey(ECTypedKey key)
            {
            return "NewInstance" == key.InstanceId && "DMSDocument" == key.ClassName;
            }

        /// <summary>
        /// Gets a new folder instance
        /// </summary>
        /// <param name="connection">A repository connection</param>
        /// <param name="extendedParameters"></param>
        /// <returns>A new IECInstance instance that has DMSFolder class and will contain a newly greated folder if the instance is saved</returns>
        public static ECTypedKey GetNewFolderKey(RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            IECSchema staticSchema = GetStaticSchema(connection, extendedParameters);
            return GetNewObjectKey(staticSchema["DMSFolder"], extendedParameters);
            }

        /// <summary>
        /// Gets a value indicating whether the specified key is a key of a new folder instance
        /// </summary>
        /// <param name="key">A key to test</param>
        public static bool IsNewFolderKey(ECTypedKey key)
            {
            return "NewInstance" == key.InstanceId && "DMSFolder" == key.ClassName;
            }

        /// <summary>
        /// Tries to parse the instance identifier of a document attribute sheet instance that is unique to folder, document and attribute definition
        /// </summary>
        /// <param name="instanceId">An instance identifier of the instance in the following form "%PersistentFolderID%_ptDocumentID_%AttributeDefinitionID%"</param>
        /// <param name="folderId">A returned persistent folder ID</param>
        /// <param name="documentId">A returned persistent Document ID</param>
        /// <param name="attributeId">A returned attribute definition ID</param>
        public static bool TryParseDocumentAttributeSheetKey(string instanceId, out int folderId, out int documentId, out int attributeId, out DocumentCodeMarker documentCode)
            {
            folderId = 0;
            documentId = 0;
            attributeId = 0;
            documentCode = DocumentCodeMarker.OrdinaryAttributes;
            string separator = "_";
            string[] instanceIdFragments = instanceId.Split(separator.ToCharArray());
            if (4 == instanceIdFragments.Length)
                {
                int documentCodeId;
                if (!int.TryParse(instanceIdFragments[3], out documentCodeId))
                    return false;
                else
                    documentCode = (DocumentCodeMarker)documentCodeId;
                }
            else if (3 != instanceIdFragments.Length)
                return false;
            return
                int.TryParse(instanceIdFragments[0], out folderId) &&
                int.TryParse(instanceIdFragments[1], out documentId) &&
                int.TryParse(instanceIdFragments[2], out attributeId);
            }

        /// <summary>
        /// Changes a password of the specified connection.
        /// Throws an exception in case of a failure.
        /// </summary>
        /// <param name="connection">A valid repository connection</param>
        /// <param name="oldPassword">An old password (will not be stored in any way and hence will not be available for examination after calling the method)</param>
        /// <param name="newPassword">A new password (will not be stored in any way and hence will not be available for examination after calling the method)</param>
        public static void ChangePassword(RepositoryConnection connection, string oldPassword, string newPassword, IExtendedParameters extendedParameters)
            {
            if (null == connection)
                throw new ArgumentNullException("connection");
            if (null == oldPassword)
                throw new ArgumentNullException("oldPassword");
            if (null == newPassword)
                throw new ArgumentNullException("newPassword");
            PersistenceService service = PersistenceServiceFactory.GetService();
            IECSchema staticSchema = service.LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.LatestReadCompatible);
            //Create query
            ECQuery query;
            query = QueryHelper.CreateQuery(staticSchema, new string[] { "DMSUser" });
            //set user Id as Id
            UserSettings settings = UserSettings.GetInstance((ECSystem.Repository.RepositoryConnection)connection);
            ECQueryHelper.WhereExpressions(query, new WhereCriterion[] { new ECInstanceIdExpression(new string[] { settings.UserId }) });
            //Create operation
            ChangePasswordOperation op = new ChangePasswordOperation(oldPassword, newPassword);
            service.ExecuteOperations(connection, query, null, new ECOperation[] { op }, LoadModifiers.None, WriteModifiers.None, new Bentley.ECSystem.Operations.BatchExecutionController<IECInstance>(false), extendedParameters);
            }
        }

    public class ArrayListDataSupplier : List<IECInstance>, IPageableContainerDataSupplier<IECInstance>, IDisposable
        {

        private Dictionary<string, bool> m_additionalFlags = null;

        public ArrayListDataSupplier()
            {
            m_additionalFlags = null;
            }

        public ArrayListDataSupplier(int capacity)
            : base(capacity) { }

        #region IPageableContainerDataSupplier<IECInstance> Members

        public IEnumerable<IECInstance> Items
            {
            get { return this; }
            }

        public Dictionary<string, bool> Flags
            {

            get
                {
                if (null == m_additionalFlags)
                    {
                    m_additionalFlags = new Dictionary<string, bool>();
                    }
                return m_additionalFlags;
                }
            }
        #endregion

        #region IDisposable Members

        public void Dispose()
        { }

        #endregion
        }
    }
