/*
 * Wraps a custom-attribute instance that describes a field whose value is recalculated when other
 * fields change. Set builds that instance from an attribute record's extended data and stores it
 * on a FieldDisplayInfo under "TriggeredField", and Retrieve later reads it back and wraps it.
 * getUpdateValue returns the stored value for fixed fields; otherwise it passes the template,
 * template type, maximum length and attribute context as extended data on a query against
 * DMSGuiFieldValue and takes the first result's Value. TriggeringFields splits the UpdateOn list
 * on semicolons and caches the result.
 */
using System;
using Bentley.EC.Presentation.EditorView;
using Bentley.ECObjects.Instance;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Parsing;
using System.Collections;

namespace Bentley.ECOM.ProjectWiseProvider
{
    public class TriggeredField
    {
        IECInstance m_instance;
        /// <summary>
        /// Cache for TriggeringFields; it stays null until a non-empty UpdateOn is parsed, so null
        /// results are recomputed on every read.
        /// </summary>
        string[] m_updateOnFieldList;

        #region Construction

        /// <summary>
        /// Private, so instances come only from Retrieve.
        /// </summary>
        private TriggeredField(IECInstance instance)
        {
            m_instance = instance;
        }
        #endregion

        #region Properties
        public string UniqueID
        {
            get { return m_instance["UniqueId"].StringValue; }
        }

        public string Name
        {
            get { return m_instance["Name"].StringValue; }
        }

        public bool Fixed
        {
            // Convert.ToBoolean returns false for a null native value, so an unset Fixed counts as
            // not fixed.
            get { return System.Convert.ToBoolean(m_instance["Fixed"].NativeValue); }
        }

        public string getUpdateValue(RepositoryConnection connection, IDictionary attributeContext)
        {
            // Fixed fields return the stored UpdateValue, or null if it is unset, without running
            // any query.
            if (Fixed)
            {
                if (m_instance["UpdateValue"].IsNull)
                    return null;
                return m_instance["UpdateValue"].StringValue;
            }
            String template = m_instance["UpdateTemplate"].IsNull ? null : m_instance["UpdateTemplate"].StringValue;
           
            // A missing template type reads as 0, which means no template and yields null even
            // when a template string is present.
            int templateType = m_instance["UpdateTemplateType"].IsNull ? 0 : 
               m_instance["UpdateTemplateType"].IntValue;
            
            int maxLength = m_instance["MaxLength"].IsNull ? 0 : m_instance["MaxLength"].IntValue;
            
            if (templateType == 0)
                return null;

            return GetTriggeredFieldValue(connection, UniqueID, attributeContext, templateType, template, maxLength, m_instance);

        }

        /// <summary>
        /// Queries the DMSGuiFieldValue class of the Bentley_DMS schema with the template attached as ExtendedData,
        /// and returns the "Value" property of the first result.
        /// </summary>
        private static string GetTriggeredFieldValue(RepositoryConnection connection, string id, IDictionary attributeContext, int templateType, string valueTemplate, int maxLength, IECInstance fieldInstance)
        {
            QueryResults results = null;
            PersistenceService service = PersistenceServiceFactory.GetService();
            object schemaContext = service.GetSchemaContext(connection);
            // A null schema means it was not found, and the method returns null rather than
            // querying.
            IECSchema schema = ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1,
                0, SchemaMatchType.LatestCompatible, null, schemaContext);
            if (schema == null)
                return null;

            // Tested by class inheritance, which matches the class Set picks for code placeholder
            // fields.
            bool codePlaceholderField = fieldInstance.ClassDefinition.Is(schema["DMS_CODE_PLACEHOLDER_FIELD"]);
            ECQuery query = QueryHelper.CreateQuery(schema, schemaContext, "DMSGuiFieldValue");
            query.ExtendedDataValueSetter["TriggeredField"] = id;
            query.ExtendedDataValueSetter["PWAttributeContext"] = attributeContext;
            query.ExtendedDataValueSetter["PWAttributeUpdateTemplate"] = valueTemplate;
            query.ExtendedDataValueSetter["PWAttributeUpdateTemplateType"] = templateType;
            query.ExtendedDataValueSetter["PWAttributeCodePlaceholderField"] = codePlaceholderField;
            query.ExtendedDataValueSetter["PWFieldLength"] = maxLength;
            QueryHelper.SelectProperties(query, "Value");
            using (results = service.ExecuteQuery(connection, query, -1))
            {
                if (results != null)
                {
                    // Only the first element is examined: if its Value is null, the break ends the
                    // loop and null is returned without looking at later results.
                    foreach (IECInstance instance in results.ElementsInAllPages)
                    {
                        if (!instance["Value"].IsNull)
                        {
                            string value = instance["Value"].StringValue;
                            return value;
                        }
                        break;
                    }
                }
            }
            return null;
        }

        public string[] TriggeringFields
        {
            get
            {
                if (null != m_updateOnFieldList) return m_updateOnFieldList;

                if (m_instance["UpdateOn"].IsNull)
                    return null;
                string value = m_instance["UpdateOn"].StringValue;
                // An empty UpdateOn yields null, not an empty array.
                if (String.IsNullOrEmpty(value)) return null;
                // Empty entries are kept, so "A;;B" gives three entries with an empty middle one,
                // and each entry is then mapped through Utility.GetAttributeFieldName. The cached
                // array itself is returned, so a caller that changes it also changes the cache.
                m_updateOnFieldList = value.Split(new char[] { ';' });
                for (int i = 0; i < m_updateOnFieldList.Length; i++)
                {
                    m_updateOnFieldList[i] = Utility.GetAttributeFieldName(m_updateOnFieldList[i]);
                }
                return m_updateOnFieldList;
            }
        }
        #endregion

        /**
         * Retrieves the triggered field custom attribute instance from a PresentationField instance
         **/
        public static TriggeredField Retrieve(FieldDisplayInfo displayInfo)
        {
            // Returns null when the attribute is absent or is not an IECInstance.
            if (!displayInfo.CustomAttributes.Contains("TriggeredField"))
                return null;
            IECInstance instance = displayInfo.CustomAttributes["TriggeredField"] as IECInstance;
            if (instance == null)
                return null;
            return new TriggeredField(instance);
        }

        /***
         * Creates, fills in, and stores a new triggered field custom attribute.
         */
        public static void Set(IECSchema staticSchema, FieldDisplayInfo displayInfo, string name, IECInstance attributeRecord)
        {
            string id = attributeRecord.InstanceId;
            bool fixedValue = false;
            // The fixed flag stays false unless the record carries the key.
            if (attributeRecord.ExtendedData.ContainsKey("PWAttributeUpdateValueFixed"))
                fixedValue = Convert.ToBoolean(attributeRecord.ExtendedData["PWAttributeUpdateValueFixed"]);
            string updateValue = attributeRecord.ExtendedData.GetValueAs<string>("PWAttributeUpdateValue", null);
            string updateOn = attributeRecord.ExtendedData.GetValueAs<string>("PWAttributeUpdateOn", null);
            string updateTemplate = attributeRecord.ExtendedData.GetValueAs<string>("PWAttributeUpdateTemplate", null);
            int updateTemplateType = attributeRecord.ExtendedData.GetValueAs<int>("PWAttributeUpdateTemplateType", 0);
            int length = 0;
            if (displayInfo.CustomAttributes.Contains("PWFieldLength"))
            {
                // The cast throws InvalidCastException if the stored object is not a boxed int.
                length = (int)displayInfo.CustomAttributes["PWFieldLength"];
            }
            DocumentCodeFieldType codeFieldType = DocumentCodeFieldType.None;
            if (!attributeRecord["CodeFieldType"].IsNull)
                codeFieldType = (DocumentCodeFieldType)(attributeRecord["CodeFieldType"].IntValue);
            string customAttributeClass = (codeFieldType == DocumentCodeFieldType.CodePlaceholder) ?
                "DMS_CODE_PLACEHOLDER_FIELD" : "DMS_TRIGGERED_FIELD";

            // create triggered field custom attribute
            IECClass triggeredFieldClass = staticSchema.GetClass(customAttributeClass);
            if (triggeredFieldClass == null)
                throw (new Exception(customAttributeClass + " custom attribute not defined in the schema"));
            IECInstance triggeredField = triggeredFieldClass.CreateInstance();
            triggeredField["UniqueId"].NativeValue = id;
            triggeredField["Name"].NativeValue = name;
            triggeredField["Fixed"].NativeValue = fixedValue;
            if (null != updateValue)
                triggeredField["UpdateValue"].NativeValue = updateValue;
            // Only a positive length is stored, so MaxLength stays null otherwise and
            // getUpdateValue then reads it as 0.
            if (length > 0)
                triggeredField["MaxLength"].IntValue = length;

            if (null != updateOn)
                triggeredField["UpdateOn"].NativeValue = updateOn;
            // Template and type are stored together only when both are meaningful; otherwise a
            // non-fixed field reads its type as 0 and getUpdateValue returns null.
            if (updateTemplateType > 0 && !String.IsNullOrEmpty(updateTemplate))
            {
                triggeredField["UpdateTemplate"].NativeValue = updateTemplate;
                triggeredField["UpdateTemplateType"].NativeValue = updateTemplateType;
            }
            // Replaces any triggered-field attribute already on the display info.
            displayInfo.CustomAttributes["TriggeredField"] = triggeredField;
        }

    }
}
