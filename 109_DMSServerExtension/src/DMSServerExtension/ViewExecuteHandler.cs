/*
 * Reads view-column mappings from a schema and fills in how view columns display document data.
 * `ViewMapper.Initialize` scans the `DMS_COLUMN_MAPPINGS` custom attribute on the `DMSViewColumn`
 * class and stores each column entry in a static dictionary keyed by type plus column name. Three
 * private helpers each fill the `MappedPropertyArray` of a view-column instance in a different
 * way. The first copies display class, property and relationship hops from a supplied column
 * array. The second points the column at an environment attribute through a chain of folder hops,
 * and the third points it at a file property. `ViewExecuteHandler` only keeps the execution data
 * it is constructed with.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Schema;
using DmsUtility;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM;

namespace DMSServerExtension
{
    /// <summary>
    /// This class is used to map file properties in ProjectWise to EC Classes and properties
    /// At class initialize time it will parse the the mapping properties within the schema and store them in a dictionary
    /// At view execute time, this class will generate the MappedPropertyArray for each column that represents a document file property
    /// </summary>
    public partial class ViewMapper
    {
        //map containing the column name and its property mapping
        static Dictionary<string, PropertyMapStruct> s_mapping;
        /// <summary>
        /// At class intialization time this will parse the file properties mapping from the schema
        /// </summary>
        /// <param name="pSchema">Schema that contains the column mapping custom attributes</param>
        public static void Initialize(IECSchema pSchema)
        {
            // Every call replaces the dictionary, so mappings from an earlier schema are dropped.
            // If the schema lacks the class, the attribute or the array, the map is left empty
            // rather than null.
            s_mapping = new Dictionary<string, PropertyMapStruct>();
            IECArrayValue columnMapArray, propertyMapArray;
            IECStructValue dmsColumnMapStruct;
            IECClass classMap = pSchema.GetClass("DMSViewColumn");

            if (null != classMap)
            {
                IECInstance instance = classMap.GetCustomAttributes("DMS_COLUMN_MAPPINGS");
                if (null != instance)
                {
                    string columnRead;
                    int m_mapCount;
                    // Each entry of this array is a struct that carries a `Type` string and its
                    // own `ColumnMapArray` of column entries.
                    IECArrayValue typedColumnMapArray = instance["TypedColumnMapArray"] as IECArrayValue;
                    if (null != typedColumnMapArray)
                    {
                        for (int i = 0; i < typedColumnMapArray.Count; i++)
                        {
                            dmsColumnMapStruct = typedColumnMapArray[i] as IECStructValue;
                            if (null != dmsColumnMapStruct)
                            {
                                columnRead = dmsColumnMapStruct.GetAsString("Type");
                                columnMapArray = dmsColumnMapStruct["ColumnMapArray"] as IECArrayValue;

                                if (null != columnMapArray)
                                {
                                    // Column entries are reached through EC access strings such as
                                    // `"[2].Name"` rather than by indexing the array directly.
                                    for (m_mapCount = 0; m_mapCount < columnMapArray.Count; ++m_mapCount)
                                    {

                                        string typeColumnString = columnMapArray[String.Format("[{0}].Name", m_mapCount)].StringValue;
                                        string columnName = null;
                                        // `FieldName` is optional. When it is null in the schema,
                                        // the stored `fieldName` stays null.
                                        if (!columnMapArray[String.Format("[{0}].FieldName", m_mapCount)].IsNull)
                                        {
                                            columnName = columnMapArray[String.Format("[{0}].FieldName", m_mapCount)].StringValue;
                                        }
                                        propertyMapArray = columnMapArray.GetPropertyValue(String.Format("[{0}].PropertyMappingArray",
                                            m_mapCount)) as IECArrayValue;

                                        // A column entry without a `PropertyMappingArray` is
                                        // skipped and never enters the map.
                                        if (null != propertyMapArray)
                                        {
                                            // The key joins the type and the name with no
                                            // separator. For example, Type `"Env"` and Name
                                            // `"Title"` give `"EnvTitle"`. A later entry with the
                                            // same key overwrites the earlier one.
                                            string fullColumnName = columnRead + typeColumnString;
                                            PropertyMapStruct mapStruct = new PropertyMapStruct();
                                            mapStruct.fieldName = columnName;
                                            mapStruct.propertyMapping = propertyMapArray;
                                            s_mapping[fullColumnName] = mapStruct;
                                        }
                                        
                                    }
                                }
                            }
                        }

                    }
                }
            }

        }
        
        /// <summary>
        /// Copies each struct of `pCol` into the struct at the same index of the instance's
        /// `MappedPropertyArray`. The loop runs over `pCol.Count`, so the target array is indexed
        /// by the source's positions. A member that is null in the source leaves the target member
        /// as it was.
        /// </summary>
        private static void SetViewColumnMappedPropertyArray(ECArrayValue pCol, IECInstance pInstance)
        {
            ECArrayValue fileProperties = pInstance["MappedPropertyArray"] as ECArrayValue;
            if (null != fileProperties)
            {
                for (int i = 0; i < pCol.Count; i++)
                {
                    ECStructValue displayPropMap = fileProperties[i] as ECStructValue;
                    ECStructValue col =  pCol[i] as ECStructValue;

                    if (!col["DisplayClass"].IsNull)
                    {
                        displayPropMap["DisplayClass"].StringValue = col["DisplayClass"].StringValue;
                    }

                    if (!col["Property"].IsNull)
                    {
                        displayPropMap["Property"].StringValue = col["Property"].StringValue;
                    }
                    
                    
                    // Each relationship hop is copied member by member: relationship class,
                    // direction and target class at index `j`.
                    if (!col["RelationshipPath"].IsNull)
                    {
                        string relationshipPath = "RelationshipPath";
                        ECArrayValue colPath = col["RelationshipPath"] as ECArrayValue;
                        for (int j = 0; j < colPath.Count; ++j)
                        {
                            displayPropMap[String.Format("{0}[{1}].{2}", relationshipPath, j, "RelationshipClass")].StringValue = colPath[String.Format("[{0}].{1}", j, "RelationshipClass")].StringValue;
                            displayPropMap[String.Format("{0}[{1}].{2}", relationshipPath, j, "Direction")].StringValue = colPath[String.Format("[{0}].{1}", j, "Direction")].StringValue;
                            displayPropMap[String.Format("{0}[{1}].{2}", relationshipPath, j, "ToClass")].StringValue = colPath[String.Format("[{0}].{1}", j, "ToClass")].StringValue;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Makes the first mapped property display an environment attribute of the document.
        /// `fieldContext` must parse as the environment id. If parsing fails, the error is logged
        /// and the instance is left unchanged.
        /// </summary>
        private static void SetEnvironmentViewColumnMappedPropertyArray(RepositoryConnection connection, DMSSession dmsSession, string fieldContext, string fieldName, IECInstance pInstance)
        {
            int envID = 0;
            try
            {
                envID = int.Parse(fieldContext);
            }
            catch (Exception ex)
            {
                Log.Logger.error(ex.ToString());
                return;
            }

            ECArrayValue mappedPropertyArray = pInstance["MappedPropertyArray"] as ECArrayValue;
            if (null != mappedPropertyArray)
            {
                // Only the first entry of the mapped property array is written.
                ECStructValue displayStructValue = mappedPropertyArray[0] as ECStructValue;
                if (null != displayStructValue)
                {
                    // The field name is encoded in place into a valid EC name before it becomes
                    // the displayed property.
                    ECNameValidation.EncodeToValidName(ref fieldName);

                    // The result of `CreateEnvironmentPath` chooses the branch: a non-empty path
                    // builds folder hops, otherwise a single hop is written.
                    String environmentPath = CreateEnvironmentPath(connection, dmsSession, envID);
                    // if the environments are children of folders
                    if (!String.IsNullOrEmpty(environmentPath))
                    {
                        //Set the return columns to be properties of the environment of the document
                        displayStructValue["DisplayClass"].StringValue = RelationshipClassHelper.DocumentClassName;
                        displayStructValue["Property"].StringValue = fieldName;
                        String relationshipPath = "RelationshipPath";

                        //Create the path from DMSDocument <-Content- DMSFolder... <-Content- ENVIRONMENT path
                        int k;
                        // Writes `ParentDepth - 1` `DocumentFolder` hops toward the folder class.
                        // For example, `ParentDepth` 3 fills indexes 0 and 1 with folder hops. If
                        // `ParentDepth` is 1 or less, the loop does nothing.
                        for (k = 0; k < dmsSession.ParentDepth - 1; ++k)
                        {
                            ECStructValue displayEntryStruct = displayStructValue[String.Format("{0}[{1}]", relationshipPath, k)] as ECStructValue;
                            displayEntryStruct["RelationshipClass"].StringValue = "DocumentFolder";
                            displayEntryStruct["Direction"].IntValue = 0;
                            displayEntryStruct["ToClass"].StringValue = String.Format("{0}:{1}", AddInDmsSchema.Name, AddInDmsSchema.FolderSchema.EcSchemaName);
                        }
                        // `k` keeps its value from after the loop, so the environment hop lands
                        // right after the last folder hop. That is index 2 when `ParentDepth` is
                        // 3, or index 0 when no folder hops were written.
                        ECStructValue displayEntryStruct2 = displayStructValue[String.Format("{0}[{1}]", relationshipPath, k)] as ECStructValue;

                        displayEntryStruct2["RelationshipClass"].StringValue = RelationshipClassHelper.EnvironmentClassName;
                        displayEntryStruct2["Direction"].IntValue = 0;
                        displayEntryStruct2["ToClass"].StringValue = environmentPath;                       
                    }
                    else
                    {
                        //Set the return columns to be properties of the environment of the document
                        displayStructValue["DisplayClass"].StringValue = RelationshipClassHelper.DocumentClassName;
                        displayStructValue["Property"].StringValue = fieldName;
                        String relationshipPath = "RelationshipPath";
                        // Without a path, the document links to the environment class in one hop
                        // at index 0.
                        ECStructValue displayEntryStruct = displayStructValue[String.Format("{0}[{1}]", relationshipPath, 0)] as ECStructValue;
                        displayEntryStruct["RelationshipClass"].StringValue = RelationshipClassHelper.EnvironmentClassName;
                        displayEntryStruct["Direction"].IntValue = 0;
                        displayEntryStruct["ToClass"].StringValue = environmentPath;
                    }
                }
            }
        }

        /// <summary>
        /// Makes the first mapped property display a file property of the document. The property
        /// name gets a `"Prop_"` prefix, so `"Size"` becomes `"Prop_Size"`. A single hop goes
        /// through `DocumentFileProperties` to `Bentley_DMS_Dynamic:DMSFileProperties`.
        /// </summary>
        private static void SetFilePropertyViewColumnMappedPropertyArray(string fieldName, IECInstance pInstance)
        {
            ECArrayValue mappedPropertyArray = pInstance["MappedPropertyArray"] as ECArrayValue;
            if (null != mappedPropertyArray)
            {
                ECStructValue displayStructValue = mappedPropertyArray[0] as ECStructValue;
                if (null != displayStructValue)
                {
                    // The display class here is the literal `"DMSDocument"`, whereas the
                    // environment helper uses `RelationshipClassHelper.DocumentClassName`.
                    displayStructValue["DisplayClass"].StringValue = "DMSDocument";
                    displayStructValue["Property"].StringValue = "Prop_" + fieldName;
                    String relationshipPath = "RelationshipPath";
                    displayStructValue[String.Format("{0}[0].{1}", relationshipPath, "RelationshipClass")].StringValue = "DocumentFileProperties";
                    displayStructValue[String.Format("{0}[0].{1}", relationshipPath, "Direction")].IntValue = 0;
                    displayStructValue[String.Format("{0}[0].{1}", relationshipPath, "ToClass")].StringValue = String.Format("{0}:{1}", "Bentley_DMS_Dynamic", "DMSFileProperties");
                }
            }
        }

        /// <summary>
        /// One dictionary value per mapping key. It holds the column's `FieldName`, which may be
        /// null, and its `PropertyMappingArray` from the schema.
        /// </summary>
        private class PropertyMapStruct
        {
            public string fieldName;
            public IECArrayValue propertyMapping;
        }
    }
    
    public partial class ViewExecuteHandler : IOperationsExecutor
    {
        /// <summary>
        /// Set once by the constructor and kept for the handler's operations.
        /// </summary>
        private ExecutionData m_executionData;

        public ViewExecuteHandler(ExecutionData executionData)
        {
            m_executionData = executionData;
        }
   }
}
