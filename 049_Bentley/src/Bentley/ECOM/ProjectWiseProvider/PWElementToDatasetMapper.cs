/*
 * Fills a DataTable named "PWQueryResults" with one row per EC instance, taking each column's
 * value from the content group's field display infos. AddElementToDataset creates the table and a
 * per-table field cache on the first call, storing the cache in the table's ExtendedProperties so
 * that later calls reuse both. AddRowFromInstance asks the cache for the fields of the instance's
 * class and writes keys, navigation nodes, formatted strings or property values reached through
 * chains of related classes. It then fills derived icon, native-id and status columns from values
 * already in the row, so those steps must follow the field pass.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Text;
using System.Data;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.ECObjects.UI;

namespace Bentley.ECOM.ProjectWiseProvider
{
    ///<summary>
    /// Class that is responsible for creating rows in DataSet according to the grid query definition.
    /// DataTables in the DataSet has columns which correspond to FieldDisplayInfo in the grid query definition.
    ///</summary>
    ///
    public class PWElementToDatasetMapper : IElementToDatasetMapper
    {
        ///<summary>
        /// Column IField.Type that identifies accessor syntax
        ///</summary>
        ///
        public static readonly string ACCESSORSYNTAX_ECFORMATSTRING = "ECFormatString";

        /// <summary>
        /// Holds, for one table, the field list resolved per class so that field infos are matched
        /// against columns and parsed once per class rather than once per row. The field infos and
        /// table are fixed at construction.
        /// </summary>
        private class CachedFieldInformation
        {
            /// <summary>
            /// Fetched once in the constructor from the connection of the first call; every later
            /// row built with this cache reuses it.
            /// </summary>
            private Object m_schemaContext;
            /// <summary>
            /// Keyed by the class's Name alone, so classes that share a name share one field list.
            /// </summary>
            private Dictionary<String, IEnumerable<CachedField>> m_classFields =
                new Dictionary<String, IEnumerable<CachedField>>();
            private IEnumerable<FieldDisplayInfo> m_fieldInfos;
            private DataTable m_dataTable;

            internal CachedFieldInformation(RepositoryConnection connection,
                IEnumerable<FieldDisplayInfo> fields, DataTable instanceTable)
            {
                m_schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(connection);
                m_fieldInfos = fields;
                m_dataTable = instanceTable;
            }

            /// <summary>
            /// Builds the list on the first request for a class name and returns the stored list on
            /// every later request.
            /// </summary>
            internal IEnumerable<CachedField> GetFields(IECClass instanceClass)
            {
                if (!m_classFields.ContainsKey(instanceClass.Name))
                    m_classFields[instanceClass.Name] = GenerateFields(instanceClass);

                return m_classFields[instanceClass.Name];
            }

            /// <summary>
            /// Walks the field infos in order and keeps only those whose name matches a column of
            /// the table. The key and node fields are kept as they are, and format-string fields
            /// keep their accessor. Any other field is kept only when its class-specific info has
            /// ECExpression syntax and a non-empty accessor; all other fields get no entry, so
            /// their columns stay DBNull.
            /// </summary>
            internal IEnumerable<CachedField> GenerateFields(IECClass instanceClass)
            {
                string displayClass = instanceClass.Name;

                List<CachedField> retList = new List<CachedField>();
                DataColumn col;
                CachedField colData;
                foreach (FieldDisplayInfo fieldInfo in m_fieldInfos)
                {
                    // The name indexer of a DataColumnCollection returns null for a missing
                    // column, which is how fields without a column are skipped.
                    col = m_dataTable.Columns[fieldInfo.Name];
                    if (col != null)
                    {
                        colData = new CachedField();
                        colData.Name = fieldInfo.Name;
                        colData.Column = col;

                        if ("ECSYSTEM_KEY" == fieldInfo.Name)
                        {
                            retList.Add(colData);
                        }
                        else if ("ECSYSTEM_NODE" == fieldInfo.Name)
                        {
                            // The `as` cast leaves ParentNode null when the attribute is missing
                            // or is not a NavNode; the node lookup then receives a null parent.
                            colData.ParentNode = fieldInfo.CustomAttributes["ECParentNode"]
                                as NavNode;
                            retList.Add(colData);
                        }
                        else if (ACCESSORSYNTAX_ECFORMATSTRING == fieldInfo.PropertyAccessorSyntax)
                        {
                            colData.ECFormatPropertyAccessor = fieldInfo.PropertyAccessor;
                            retList.Add(colData);
                        }
                        else
                        {
                            // Uses the per-class override of the field info when one exists for
                            // this class name, so the same column can read a different accessor
                            // per class.
                            colData.TypeSpecificFieldInfo = GetTypeSpecificFieldInfo(fieldInfo, displayClass);
                            string relatedProperty = null;
                            if (colData.TypeSpecificFieldInfo.PropertyAccessorSyntax == PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION)
                                relatedProperty = colData.TypeSpecificFieldInfo.PropertyAccessor;

                            if (!String.IsNullOrEmpty(relatedProperty))
                            {
                                // The entry is added before PrepareRelatedClass fills it; both
                                // refer to the same object, so the parsed chain and property name
                                // are still seen by the list.
                                retList.Add(colData);
                                PrepareRelatedClass(instanceClass.Schema, m_schemaContext, relatedProperty, colData);
                            }
                        }
                    }
                }

                return retList;
            }

            ///<summary>
            /// recursively called method to preprocess related class names described by a string. It changes format from
            /// 'Book.Author.Name' to a list of IECClasses
            ///</summary>
            ///
            public static void PrepareRelatedClass(IECSchema schema, Object schemaContext, string propertyAccessor, CachedField field)
            {
                // Splits the accessor at dots, adding each leading segment as a related class and
                // recursing on the rest. Example: "Book.Author.Name" adds "Book", recurses on
                // "Author.Name", adds "Author", recurses on "Name", and sets PropertyName to
                // "Name". An accessor with no dot and no colon adds no class, so the property is
                // read from the instance itself.
                int iLastColon = propertyAccessor.LastIndexOf(':');   //special case when class ends in colon
                int iDot = propertyAccessor.IndexOf('.');
                Boolean colonAfterDot = false;

                // The colon case applies only once no dot remains. For "A:B.C" the dot is found
                // first, "A:B" becomes a class, and "C" is the property; for a final "S:K" the
                // whole text becomes a class.
                if (-1 == iDot && iLastColon > -1)
                    colonAfterDot = true;
                if (iDot > -1 || colonAfterDot)
                {
                    string currentClassName = colonAfterDot ? propertyAccessor : propertyAccessor.Substring(0, iDot);
                    RelatedClassSpecifier relatedClassSpecifier= new RelatedClassSpecifier(schema, schemaContext,
                        currentClassName);
                    field.RelatedClasses.Add(relatedClassSpecifier);

                    if (colonAfterDot)
                    {
                        // symbolic name 'schema:class.''property' explicitly describes property as opposed with just class name
                        // class query returns no property and a parsing function will default to class ID
                        field.PropertyName = string.Empty;
                    }
                    else
                    {
                        PrepareRelatedClass(schema, schemaContext, propertyAccessor.Substring(iDot + 1), field);
                    }
                }
                else
                {
                    // The last segment, which has neither a dot nor a colon, is the property to
                    // read on the last related instance.
                    field.PropertyName = propertyAccessor;
                }
            }

            /// <summary>
            /// Looks up the field's FieldDisplayInfoTable by class name and falls back to the
            /// shared field info when the table is null or has no entry for the class.
            /// </summary>
            private FieldDisplayInfo GetTypeSpecificFieldInfo(FieldDisplayInfo fieldInfo, string displayClass)
            {
                FieldDisplayInfo result = fieldInfo;

                if (null != fieldInfo.FieldDisplayInfoTable && fieldInfo.FieldDisplayInfoTable.ContainsKey(displayClass))
                {
                    result = fieldInfo.FieldDisplayInfoTable[displayClass] as FieldDisplayInfo;
                }
                return result;
            }
        }

        /// <summary>
        /// One resolved column. AddRowFromInstance chooses how to fill the column by checking, in
        /// order, the Name for the key or node, then a non-null ECFormatPropertyAccessor, and
        /// otherwise the RelatedClasses chain with PropertyName.
        /// </summary>
        private class CachedField
        {
            public String Name;

            public DataColumn Column;

            public NavNode ParentNode;

            public string ECFormatPropertyAccessor;

            public string PropertyName;

            public List<RelatedClassSpecifier> RelatedClasses = new List<RelatedClassSpecifier>();

            public FieldDisplayInfo TypeSpecificFieldInfo;
        }

        /// <summary>
        /// Replaces each "${Prop}" with the instance's property string; an empty name, a missing
        /// property or a null value inserts nothing. Example: "ID ${Name}-${Rev}" with Name "A" and
        /// Rev null gives "ID A-". Text outside the markers is copied unchanged.
        /// </summary>
        private static string FormatStringFromInstance(string format, IECInstance instance)
        {
            StringBuilder sb = new StringBuilder();

            int i = format.IndexOf("${");
            int lastIndex = 0;

            while (-1 != i)
            {
                sb.Append(format.Substring(lastIndex, i - lastIndex));

                // Searches for the closing brace from the marker's start; "a${b" has no brace, so
                // lastIndex falls back to the marker and the tail "${b" is appended as is.
                lastIndex = format.IndexOf("}", i);
                if (-1 == lastIndex)
                {
                    //Having "${" without a "}" means the rest of the string is just displayed unmodified.
                    lastIndex = i;
                    break;
                }

                String propertyName = format.Substring(i + 2, lastIndex - (i + 2));
                IECPropertyValue propVal = null;

                if (String.Empty != propertyName)
                    propVal = instance.FindPropertyValue(propertyName, false, false, false);

                if (null != propVal && !propVal.IsNull)
                    sb.Append(propVal.StringValue);

                // Steps past the closing brace. If the brace was the last character, the loop ends
                // and nothing is left to copy.
                lastIndex++;
                if (lastIndex == format.Length)
                    break;
                else
                    i = format.IndexOf("${", lastIndex);
            }
            // Copies the text after the last marker. After an unterminated marker this is the
            // whole rest of the string, starting at "${".
            if (lastIndex < format.Length)
                sb.Append(format.Substring(lastIndex));

            return sb.ToString();
        }

        /// <summary>
        /// Adds the instance data as a row into DataSet
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="contentGroup"> Contains field defines with FieldDisplayInfoTable that can be used to tune up properties </param>
        /// <param name="element">ECInstance or NavNode</param>
        /// <param name="dataSet">dataset to add an element to </param>
        public void AddElementToDataset(RepositoryConnection connection, ContentGroup contentGroup, object element, DataSet dataSet)
        {
            // Returns without a row when there is no content group, and also when the element does
            // not cast to IECInstance.
            if (contentGroup == null)
            {
                return;
            }

            if (dataSet == null)
            {
                dataSet = new DataSet();
            }

            IECInstance instance = element as IECInstance;
            if (instance == null)
            {
                return;
            }

            if (contentGroup.FieldDisplayInfos == null || contentGroup.FieldDisplayInfos.Count == 0)
            {
                // With no field infos, the work is handed to QueryResults using the group's first
                // query, so Queries must hold at least one entry here.
                QueryResults.AddElementToDataset(contentGroup.Queries[0], instance, dataSet);
                return;
            }

            CachedFieldInformation fieldCache;

            DataTable instanceTable = null;

                // On the first call the cache is created before the columns are added. This order
                // works only because the cache reads columns lazily, on the first GetFields. Later
                // calls reuse the stored cache and columns, so the field list of a later content
                // group is not applied to this table.
                if (!dataSet.Tables.Contains("PWQueryResults"))
                {
                    instanceTable = new DataTable("PWQueryResults");
                    fieldCache = new CachedFieldInformation(connection, contentGroup.FieldDisplayInfos, instanceTable);
                    instanceTable.ExtendedProperties["cachedFields"] = fieldCache;
                    dataSet.Tables.Add(instanceTable);
                    ContentServicePageableContainer.AddColumnsByFieldInfo(instanceTable, contentGroup.FieldDisplayInfos);
                }
                else
                {
                    instanceTable = dataSet.Tables["PWQueryResults"];
                    fieldCache = instanceTable.ExtendedProperties["cachedFields"]
                        as CachedFieldInformation;
                }

            // The row's fields are resolved from the instance's own class, so instances of
            // different classes in one table can fill different columns.
            AddRowFromInstance(dataSet, instanceTable, fieldCache, instance.ClassDefinition, instance, connection);
        }

        ///<summary>
        /// Resolve a related instance from an instance by traversing a chain of relationship classes. The method provides an alternative
        /// to IECInstance.GetRelationshipInstances approach when there's more than one relationship that could be used and only the first
        /// one returned by GetRelatedInstances is chosen by IECInstance.GetRelationshipInstances.
        ///</summary>
        ///
        public static IECInstance GetRelatedInstance(IECInstance instance, IEnumerable<RelatedClassSpecifier> relatedClasses)
        {
            // Follows the chain one step per specifier, each time taking the first instance
            // returned by GetRelatedInstances for that relationship, direction and class. It
            // returns null as soon as a step finds nothing, and an empty chain returns the
            // instance itself.
            if (instance == null)
            {
                throw new ECObjects.ECObjectsException.ArgumentError("CantBeNullExceptionMessage", "instance");
            }

            IECInstance retInstance = instance;
            foreach (RelatedClassSpecifier relationshipAndClass in relatedClasses)
            {
                IEnumerator childRelationshipInstances = retInstance.GetRelationshipInstances().
                    GetRelatedInstances(relationshipAndClass.RelationshipClass, relationshipAndClass.RelatedDirection,
                    relationshipAndClass.RelatedClass).GetEnumerator();

                if (childRelationshipInstances.MoveNext())
                {
                    IECInstance child = childRelationshipInstances.Current as IECInstance;
                    retInstance = child;
                }
                else
                {
                    return null;
                }
            }

            return retInstance;
        }

        /// <summary>
        /// The row is added to the table before any column is filled. A field that is skipped
        /// therefore stays DBNull, and an exception leaves a partly filled row in the table.
        /// </summary>
        private void AddRowFromInstance(DataSet dataSet, DataTable instanceTable, CachedFieldInformation cache,
            IECClass classInfo, IECInstance instance, RepositoryConnection connection)
        {
            DataRow row = instanceTable.NewRow();
            instanceTable.Rows.Add(row);
            // Looked up at most once per call, and only when the native-ids column exists.
            IECRelationshipClass documentIndexedComponentsClass = null;

            foreach (CachedField curField in cache.GetFields(classInfo))
            {
                DataColumn col = curField.Column;
                if (col != null)
                {
                    if ("ECSYSTEM_KEY" == curField.Name)
                    {
                        // The application-icon step reads this key back from the row. When that
                        // column exists, the key field must be present and must have been filled
                        // here.
                        row[col] = Bentley.EC.Persistence.Utility.CreateECObjectsKey(instance);
                    }
                    else if ("ECSYSTEM_NODE" == curField.Name)
                    {
                        NavNode parentNode = curField.ParentNode;
                        NavNode node = null;
                        // The provider singleton is preferred; without it the node is found
                        // through the navigation service from the instance's key.
                        PWNavigationProvider nodeSingleton = PWNavigationProvider.GetSingleton();
                        if (nodeSingleton != null)
                        {
                            node = nodeSingleton.GetNodeForInstance(connection, parentNode, instance);
                        }
                        else
                        {
                            ECTypedKey ecObjKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey(instance);
                            NavigationService navigationService = NavigationServiceFactory.GetService();
                            node = navigationService.GetNodeFromKey(connection, parentNode, ecObjKey, null);
                        }
                        row[col] = node;
                    }
                    else if (null != curField.ECFormatPropertyAccessor)
                    {
                        row[col] = FormatStringFromInstance(curField.ECFormatPropertyAccessor, instance);
                    }
                    else
                    {
                        object value = null;

                        // A null container, when a relationship step finds no instance, leaves the
                        // column untouched.
                        IECInstance propertyContainer = GetRelatedInstance(instance, curField.RelatedClasses);
                        if (propertyContainer != null)
                        {
                            if (!string.IsNullOrEmpty(curField.PropertyName))
                            {
                                IECPropertyValue propValue = propertyContainer.GetPropertyValue(curField.PropertyName);
                                if (null != propValue)
                                {
                                    // A property with an extended type, where the type is anything
                                    // other than -1, is shown through its default display string
                                    // instead of its native value.
                                    if (-1 != (int)ECPropertyPane.GetExtendedType(propValue.Property))
                                        value = ECMultiInstancePropertyAdapter.GetDefaultDisplayString(propValue);
                                    else if (PWImageProvider.ICON_APPLICATION == curField.Name)
                                    {
                                        // Stored as a string because the icon step below reads
                                        // this column back as the application id with an `as
                                        // string` cast.
                                        value = propValue.StringValue; //Application
                                    }
                                    else
                                    {
                                        // Since the row is new, skipping leaves the column DBNull
                                        // rather than keeping any earlier value.
                                        if (propValue.IsNull)
                                            continue; // don't touch what had been there before.

                                        value = propValue.NativeValue;
                                    }
                                }
                                else
                                    // ambiguity of schema extensions may make property value = null
                                    // we don't know what's wrong since exceptions aren't thrown by GetPropertyIn*
                                    continue;
                            }
                            else
                                // an empty propertyName means we set field to the instance id
                                value = propertyContainer.InstanceId;

                            // An empty PropertyName, which comes from a trailing "schema:class"
                            // accessor, stores the related instance's id instead of a property.
                            row[col] = value;
                        }
                    }
                }
            }

            // Replaces the application-id value written in the field pass with an icon key chosen
            // from the key's class name. The application id is read before that value is
            // overwritten, and any other class name or type system stores null.
            if (instanceTable.Columns.Contains(PWImageProvider.ICON_APPLICATION))
            {
                string icon = null;

                ECTypedKey key = row["ECSYSTEM_KEY"] as ECTypedKey;
                // Keys outside the ECObjects type system get no icon.
                if (key.TypeSystem != Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS)
                {
                    icon = null;
                }
                else if (((ECKey)key).ClassName == "DMSDocument")
                {
                    object SetType = instanceTable.Columns.Contains("SetType") && !row.IsNull("SetType") ? row["SetType"] : null;
                    object ItemType = instanceTable.Columns.Contains("ItemType") && !row.IsNull("ItemType") ? row["ItemType"] : null;

                    // A positive SetType takes precedence; otherwise an ItemType equal to 13
                    // selects the redline icon.
                    if (SetType != null && Convert.ToInt32(SetType) > 0)
                    {
                        icon = new ImageKey(PWImageProvider.ICON_GENERIC, "FlatSet").ToString();
                    }
                    else if (ItemType != null && 13 == Convert.ToInt32(ItemType))
                    {
                        icon = new ImageKey(PWImageProvider.ICON_GENERIC, "Redline").ToString();
                    }
                    else
                    {
                        // Any one of the three master flags makes the document a master. Each flag
                        // is converted through an int, so any nonzero value counts as true.
                        bool isMaster = false;
                        if (instanceTable.Columns.Contains("IsRefMaster") && !row.IsNull("IsRefMaster"))
                            isMaster = Convert.ToBoolean(Convert.ToInt32(row["IsRefMaster"]));
                        if (!isMaster && instanceTable.Columns.Contains("IsSateliteMaster") && !row.IsNull("IsSateliteMaster"))
                            isMaster = Convert.ToBoolean(Convert.ToInt32(row["IsSateliteMaster"]));
                        if (!isMaster && instanceTable.Columns.Contains("IsRedlineMaster") && !row.IsNull("IsRedlineMaster"))
                            isMaster = Convert.ToBoolean(Convert.ToInt32(row["IsRedlineMaster"]));

                        if (isMaster)
                            icon = PWImageProvider.ICON_MASTER_APPLICATION;
                        else
                            icon = PWImageProvider.ICON_APPLICATION;

                        //Get the application id
                        string appId = row.IsNull(PWImageProvider.ICON_APPLICATION) ?
                            "0" : row[PWImageProvider.ICON_APPLICATION] as string;
                        // The application id was read from the application column, with "0" used
                        // when it is null. When a file name is present its extension follows a
                        // '|'; for example, app id "5" and file "a.dgn" give "5|.dgn" as the image
                        // detail.
                        string fileName = instanceTable.Columns.Contains("FileName") && !row.IsNull("FileName") ? row["FileName"] as string : null;
                        if (fileName != null)
                        {
                            icon = new ImageKey(icon, appId.ToString() + "|" + System.IO.Path.GetExtension(fileName)).ToString();
                        }
                        else
                        {
                            icon = new ImageKey(icon, appId).ToString();
                        }
                    }
                }
                else if (((ECKey)key).ClassName == "DMSFolder")
                {
                    // Unlike the document case, this reads Type from the instance itself rather
                    // than from the row; a value of 2 selects the project icon.
                    if (instance["Type"] != null && instance["Type"].IntValue == 2)
                    {
                        icon = new ImageKey(PWImageProvider.ICON_GENERIC, "ProjectClosed").ToString();
                    }
                    else
                    {
                        icon = new ImageKey(PWImageProvider.ICON_GENERIC, "FolderClosed").ToString();
                    }

                }
                else if (((ECKey)key).ClassName == "DMSCustomFolder")
                {
                    icon = new ImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderClosed").ToString();
                }
                else if (((ECKey)key).ClassName == "DMSCustomLink")
                {
                    icon = new ImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderURL").ToString();
                }
                row[PWImageProvider.ICON_APPLICATION] = icon;

            }

            // Joins the NativeIds of the instances related forward through
            // DocumentIndexedComponents, separated by spaces, so ids "10" and "11" give "10 11".
            // The column gets an empty string when there is no relationship collection or no
            // related instance.
            if (instanceTable.Columns.Contains(".NativeIds"))
            {
                string nativeIds = null;
                IECRelationshipInstanceCollection relInstances = instance.GetRelationshipInstances();
                if (null != relInstances)
                {
                    if (null == documentIndexedComponentsClass)
                    {
                        // Resolved by name from the schema of the instance's class; the `as` cast
                        // yields null if that class is not a relationship class.
                        documentIndexedComponentsClass = classInfo.Schema.GetClass("DocumentIndexedComponents") as IECRelationshipClass;
                    }

                    IEnumerable indexedComponents = instance.GetRelationshipInstances().GetRelationshipInstances(
                        documentIndexedComponentsClass, RelatedInstanceDirection.Forward, null);

                    foreach (IECInstance indexedComponent in indexedComponents)
                    {
                        // An empty value so far is replaced rather than extended, so values ""
                        // then "7" give "7" with no leading space.
                        if (null == nativeIds || nativeIds.Length == 0)
                        {
                            nativeIds = indexedComponent["NativeIds"].StringValue;
                        }
                        else
                        {
                            nativeIds += " " + indexedComponent["NativeIds"].StringValue;
                        }
                    }
                }
                row[".NativeIds"] = null == nativeIds? "": nativeIds;
            }

            // All four source columns must exist and be non-null; otherwise GetStatusType returns
            // null and the status column is left unchanged.
            if (instanceTable.Columns.Contains(PWImageProvider.ICON_STATUS))
            {
                String statusType = GetStatusType
                    (
                        instanceTable.Columns.Contains("DmsStatus") && !row.IsNull("DmsStatus") ? row["DmsStatus"] : null,
                        instanceTable.Columns.Contains("Access") && !row.IsNull("Access") ? row["Access"] : null,
                        instanceTable.Columns.Contains("IsOutToMe") && !row.IsNull("IsOutToMe") ? row["IsOutToMe"] : null,
                        instanceTable.Columns.Contains("OriginalNo") && !row.IsNull("OriginalNo") ? row["OriginalNo"] : null
                    ); ;

                if (statusType != null)
                    row[PWImageProvider.ICON_STATUS] = new ImageKey(PWImageProvider.ICON_STATUS, statusType).ToString();
            }

            // The class icon key is built from the instance's class name, regardless of any field
            // value.
            if (instanceTable.Columns.Contains(PWImageProvider.IMAGE_ODS_CLASS_ICON))
            {
                row[PWImageProvider.IMAGE_ODS_CLASS_ICON] = new
                    ImageKey(PWImageProvider.IMAGE_ODS_CLASS_ICON,
                    ((IECNamed)instance.ClassDefinition).Name).ToString();
            }
        }

        /// <summary>
        /// Maps the status code, the access bits and the checked-out and version values to a status
        /// icon name. It returns null when any input is null, and "Unknown" for an unlisted code.
        /// </summary>
        private string GetStatusType(object statusValue, object accessValue, object outToMeValue, object originalNoValue )
        {
            if (statusValue == null || accessValue == null || outToMeValue == null || originalNoValue == null)
            {
                return null;
            }

            string status = statusValue as string;
            Int64 access = Convert.ToInt32(accessValue);
            Boolean outToMe = Convert.ToInt16(outToMeValue) > 0;
            Int32 originalNo = Convert.ToInt32(originalNoValue);
            // Write is denied when bit 8 is clear. Example: status "o" with access 9 and out-to-me
            // 1 gives "CheckedOutToMe", while access 1 gives "CheckedOut".
            Boolean writeDenied = 0 == (access & 8);
            // Codes are compared upper-cased, so "io" and "IO" would be treated alike.
            switch (status.ToUpper())
            {
                case "I":
                    // A document with a positive OriginalNo, or one without write access, shows
                    // read-only even when checked in.
                    if (originalNo > 0 || writeDenied)
                        return "ReadOnly";
                    else
                        return "ReadWrite";
                case "O":
                    if (!outToMe || writeDenied)
                    {
                        return "CheckedOut";
                    }
                    else
                    {
                        return "CheckedOutToMe";
                    }
                case "OX":
                    // Unlike the "O" case, this tests the raw value for zero instead of the
                    // converted positive flag.
                    if (Convert.ToInt16(outToMeValue) == 0 || writeDenied)
                    {
                        return "CheckedOut";
                    }
                    else
                    {
                        return "Exported";
                    }
                case "IF":
                    // Only the version number matters here; access is not consulted for final
                    // status.
                    if (originalNo > 0)
                        return "VersionFinalStatus";
                    else
                        return "FinalStatus";
                case "OS":
                    if (!outToMe || writeDenied)
                    {
                        return "SharedOut";
                    }
                    else
                    {
                        return "SharedOutToMe";
                    }
                case "GO":
                    return "GoingOut";
                // Both codes map to the same name.
                case "CI":
                case "M":
                    return "CommingIn";
                default:
                    return "Unknown";
            }
        }
    }
}
