/*
 * Builds and adjusts the FieldDisplayInfo column descriptions used by ProjectWise navigation
 * views. A column keeps one sub-entry per display class in its FieldDisplayInfoTable, keyed by
 * class name, each with its own property accessor. AddRequiredProperties builds the columns from
 * requested names and from the static systemFields catalog. UpdateSelectProperties then records
 * each system column's accessors in a DisplayClassPropertyList, and it makes the fallback columns
 * visible when every column is hidden. DisplayClassProperties keeps, per class, a tree of
 * relationship joins that AddedRelatedClasses later turns into related-property selects on an
 * ECQuery.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using System.Collections;
using System.Globalization;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// This class contains all the internal methods involved in modifying and filtering the Naviagation View FieldDisplayInfo structures
    /// </summary>
    partial class FieldDisplayInfoHelper
    {
        /// <summary>
        /// Custom attribute key that marks a column as a system column; UpdateSelectProperties only
        /// processes columns whose value here is true.
        /// </summary>
        internal const string KEY_SYSTEM_FIELD = "IsSystemProperty";

        /// <summary>
        /// Tests to see if this FieldDisplayInfo Contains the specified property on the specified class
        /// </summary>
        /// <param name="fieldInfo"></param>
        /// <param name="className"></param>
        /// <param name="propertyName"></param>
        /// <returns></returns>
        public static bool ContainsProperty(FieldDisplayInfo fieldInfo, string className, string propertyName)
        {
            // With no per-class table, only the top-level Name is compared, and only when no class
            // is given; otherwise the class's sub-entry must carry the property name. Example:
            // CreateSystemProperty("Name", "Name", ...) stores a document-class sub-entry named
            // "Name", so asking for the document class and "Name" returns true.
            Hashtable fieldDisplayInfoTable = fieldInfo.FieldDisplayInfoTable;
            if (fieldDisplayInfoTable == null)
                return (className == null || className.Length == 0) && propertyName == fieldInfo.Name;
            // Once a table exists, className must not be null, because Hashtable.ContainsKey
            // throws on a null key.
            if (!fieldDisplayInfoTable.ContainsKey(className))
                return false;
            FieldDisplayInfo fieldDisplayInfo = fieldDisplayInfoTable[className] as FieldDisplayInfo;
            if (fieldDisplayInfo.Name == propertyName)
                return true;
            return false;
        }

        /// <summary>
        /// Creates a hidden system column for a class-qualified required field that is not in the
        /// systemFields catalog.
        /// </summary>
        public static FieldDisplayInfo CreateRequiredProperty(string className, string fieldName)
        {
            FieldDisplayInfo rVal = new FieldDisplayInfo();
            rVal.Name = fieldName;
            rVal.Label = fieldName;
            rVal.Visible = false;

            FieldDisplayInfo descriptionDisplayInfo = new FieldDisplayInfo();
            // Set for both branches so that UpdateSelectProperties treats this column as a system
            // column.
            rVal.CustomAttributes[KEY_SYSTEM_FIELD] = true;

            if (PropertyHelper.DMSMonikerClassName == className)
            {
                // Used for Image column heading. Name can't be 'Image' since PWImageProvider's where-cause checks it to be 'DMSMoniker.Image'
                rVal.Name = className + '.' + fieldName;
                rVal.Label = rVal.Name;

                FieldDisplayInfo documentProperty = new FieldDisplayInfo();
                documentProperty.Name = fieldName;
                documentProperty.Label = fieldName;
                documentProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                // Documents reach the moniker by following the MonikerDocument relationship
                // backward and then reading the field; folders do the same through MonikerFolder
                // below.
                documentProperty.PropertyAccessor = RelatedClassSpecifier.FormatString("MonikerDocument", RelatedInstanceDirection.Backward, PropertyHelper.DMSMonikerClassName) + "." + fieldName;
                rVal.FieldDisplayInfoTable[PropertyHelper.DMSDocumentClass] = documentProperty;

                FieldDisplayInfo folderProprety = new FieldDisplayInfo();
                folderProprety.Name = fieldName;
                folderProprety.Label = fieldName;
                folderProprety.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                folderProprety.PropertyAccessor = RelatedClassSpecifier.FormatString("MonikerFolder", RelatedInstanceDirection.Backward, PropertyHelper.DMSMonikerClassName) + "." + fieldName;
                rVal.FieldDisplayInfoTable[PropertyHelper.DMSFolderClass] = folderProprety;
                rVal.CustomAttributes[PropertyHelper.UsesJoinedTable] = true;
            }
            else
            {
                // Outside the moniker case, a single sub-entry for the given class reads the field
                // directly, and the root column uses the same accessor.
                descriptionDisplayInfo.Name = fieldName;
                descriptionDisplayInfo.Label = fieldName;
                descriptionDisplayInfo.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                descriptionDisplayInfo.PropertyAccessor = fieldName;
                rVal.FieldDisplayInfoTable[className] = descriptionDisplayInfo;
                rVal.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                rVal.PropertyAccessor = fieldName;
            }

            return rVal;
        }

        /// <summary>
        /// Generates a FieldDisplayInfo for a system property
        /// </summary>
        /// <param name="docFieldName">The property for a document</param>
        /// <param name="folderFieldName">The property for a folder. If null, docFieldName will be used</param>
        /// <param name="culture">The UICulture used for getting the resource identifier</param>
        /// <param name="resourceIdentifier">The string resource identifier. Falls back to fieldName if the culture is null or the string can't be found for the culture</param>
        /// <param name="visibleIfNoView">The field should default to visible if PW has no default</param>
        /// <param name="imageField">True if this is an image field</param>
        public static FieldDisplayInfo CreateSystemProperty(string docFieldName, string folderFieldName, CultureInfo culture, string resourceIdentifier, bool visibleIfNoView, bool imageField)
        {
            // The root column is named after the folder property when one exists. Example: the
            // ProjGuid catalog entry gives a root column named ParentGuidPropName, a document
            // sub-entry reading ProjGuid and a folder sub-entry reading ParentGuidPropName.
            string fieldName = folderFieldName ?? docFieldName;
            FieldDisplayInfo rootFieldDisplayInfo = null;
            if (imageField)
                rootFieldDisplayInfo = FieldDisplayInfo.CreateImageField(fieldName);
            else
            {
                rootFieldDisplayInfo = new FieldDisplayInfo();
                rootFieldDisplayInfo.Name = fieldName;
            }
            // The label is the field name unless a resource identifier is given, in which case the
            // culture-specific string replaces it.
            rootFieldDisplayInfo.Label = fieldName;
            if (resourceIdentifier != null)
                rootFieldDisplayInfo.Label = LocalizedStrings.ResourceManager.GetString(resourceIdentifier, culture);
            if (fieldName == PropertyHelper.ECSYSTEM_KEY)
                rootFieldDisplayInfo.Type = typeof(ECTypedKey);
            // Every system column starts hidden; VISIBLE_IF_NO_VIEW, set at the end, lets
            // UpdateSelectProperties show it when nothing else is visible.
            rootFieldDisplayInfo.Visible = false;
            // The application icon is only given a document sub-entry, which reads through the
            // DocumentApplication relationship and is flagged as using a joined table.
            if (PWImageProvider.ICON_APPLICATION == fieldName)
            {
                FieldDisplayInfo documentProperty = new FieldDisplayInfo();
                documentProperty.Name = fieldName;
                documentProperty.Label = fieldName;
                documentProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                documentProperty.PropertyAccessor = "DocumentApplication:0:DMSApplication";
                rootFieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSDocumentClass] = documentProperty;
                rootFieldDisplayInfo.CustomAttributes[PropertyHelper.UsesJoinedTable] = true;

            }
            else if (docFieldName == ".NativeIds")
            {
                FieldDisplayInfo documentProperty = new FieldDisplayInfo();
                documentProperty.Name = fieldName;
                documentProperty.Label = fieldName;
                documentProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                documentProperty.PropertyAccessor = "ProjectID";
                rootFieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSDocumentClass] = documentProperty;
            }
            else
            {
                // A null document or folder name leaves out that class's sub-entry, so a column
                // can apply to documents only or to folders only.
                if (docFieldName != null)
                {
                    FieldDisplayInfo documentProperty = new FieldDisplayInfo();
                    documentProperty.Name = docFieldName;
                    documentProperty.Label = docFieldName;
                    if (docFieldName == PropertyHelper.ECSYSTEM_KEY)
                        documentProperty.Type = typeof(ECTypedKey);
                    documentProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                    documentProperty.PropertyAccessor = docFieldName;
                    rootFieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSDocumentClass] = documentProperty;
                }
                if (folderFieldName != null)
                {
                    FieldDisplayInfo folderProperty = new FieldDisplayInfo();
                    folderProperty.Name = folderFieldName;
                    folderProperty.Label = folderFieldName;
                    if (folderFieldName == PropertyHelper.ECSYSTEM_KEY)
                        folderProperty.Type = typeof(ECTypedKey);
                    folderProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                    folderProperty.PropertyAccessor = folderFieldName;
                    rootFieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSFolderClass] = folderProperty;
                }

                // Name and Description also get a custom-link sub-entry: Name reads Name, while
                // Description reads the URL property.
                if ("Name" == docFieldName || "Description" == docFieldName)
                {
                    FieldDisplayInfo linkProperty = new FieldDisplayInfo();
                    linkProperty.Name = "Name" == docFieldName ? "Name" : PropertyHelper.URLPropName;
                    linkProperty.Label = linkProperty.Name;
                    linkProperty.PropertyAccessorSyntax = ProjectWiseViewProvider.PROPERTY_ACCESSOR_SYNTAX;
                    linkProperty.PropertyAccessor = linkProperty.Name;
                    rootFieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSCustomLinkClass] = linkProperty;
                }
            }
            rootFieldDisplayInfo.CustomAttributes[KEY_SYSTEM_FIELD] = true;
            rootFieldDisplayInfo.CustomAttributes[PropertyHelper.VISIBLE_IF_NO_VIEW] = visibleIfNoView;
            return rootFieldDisplayInfo;
        }

        /// <summary>
        /// Finds the first field display info that holds a property mapped without a relationship path
        /// </summary>
        /// <param name="fieldDisplayInfos">The list of field display infos to search</param>
        /// <param name="mappings">The column mappings</param>
        public static FieldDisplayInfo FindFieldDisplayInfo(List<FieldDisplayInfo> fieldDisplayInfos, ECArrayValue mappings)
        {
            // Mappings are tried in their own order and fields in list order, so the first usable
            // mapping decides the match. Mappings that have a non-empty relationship path are
            // skipped. The result is null when no mapping matches or when the mappings are empty.
            foreach (ECStructValue mapping in mappings)
            {
                ECArrayValue relationPath = mapping["RelationshipPath"] as ECArrayValue;
                if (relationPath != null && relationPath.Count > 0)
                    continue;
                string className = mapping["DisplayClass"].StringValue;
                string propertyName = mapping["Property"].StringValue;
                foreach (FieldDisplayInfo fieldInfo in fieldDisplayInfos)
                {
                    if (ContainsProperty(fieldInfo, className, propertyName))
                        return fieldInfo;
                }
            }
            return null;
        }

        /// <summary>
        /// Each entry gives the document property, folder property, resource id, visible-if-no-view
        /// and image flags, plus an optional component-view-only flag. A null document or folder
        /// name means the column applies to the other class only. Only Name, Description and
        /// FileName are visible when there is no view, and only .NativeIds is component-view only.
        /// The array is static and shared, and callers copy it before removing entries.
        /// </summary>
        static SystemField[] systemFields = new SystemField[] 
        {
            new SystemField(PropertyHelper.ECSYSTEM_KEY, PropertyHelper.ECSYSTEM_KEY, null, false, false),
            new SystemField("Name", "Name", "FieldLabel_Name", true, false),
            new SystemField("Description", "Description", "FieldLabel_Description", true, false),
            new SystemField("FileName", null, "FieldLabel_FileName", true, false),
            new SystemField("ProjGuid", PropertyHelper.ParentGuidPropName, null, false, false),
            new SystemField("DocGuid", PropertyHelper.GuidPropName, null, false, false),
            new SystemField(PropertyHelper.IsMasterPropName, null, null, false, false),
            new SystemField(PropertyHelper.OriginalNoPropName, null, null, false, false),
            new SystemField(PropertyHelper.AccessPropName, null, null, false, false),
            new SystemField(PropertyHelper.IsOutToMePropName, null, null, false, false),
            new SystemField(PropertyHelper.DmsStatusPropName, null, null, false, false),
            new SystemField(PropertyHelper.SetTypePropName, null, null, false, false),
            new SystemField(PropertyHelper.ItemTypePropName, null, null, false, false),
            new SystemField(PropertyHelper.IsRefMasterPropName, null, null, false, false),
            new SystemField(PropertyHelper.IsSateliteMasterPropName, null, null, false, false),
            new SystemField(PropertyHelper.IsRedlineMasterPropName, null, null, false, false),
            new SystemField(PWImageProvider.ICON_APPLICATION, PWImageProvider.ICON_APPLICATION, null, false, true),
            new SystemField(PWImageProvider.ICON_STATUS, null, null, false, true),
            new SystemField(".NativeIds", null, null, false, false, true),
            new SystemField(null, PropertyHelper.TypePropName, null, false, false),
            new SystemField(null, PropertyHelper.HasSubFoldersPropName, null, false, false)
        };

        /// <summary>
        /// Parse the requires fields, and adds the missing system fields to the navigator
        /// </summary>
        /// <param name="fieldDisplayInfos">The field display info</param>
        /// <param name="requiredFields">The required fields</param>
        public static void AddRequiredProperties(RepositoryConnection connection, List<FieldDisplayInfo> fieldDisplayInfos, string[] requiredFields, bool forComponentView)
        {
            // The session's UI culture is used for labels when a session exists; otherwise the
            // thread's current UI culture is used.
            CultureInfo culture = connection == null || connection.Session == null ? CultureInfo.CurrentUICulture : connection.Session.UICulture;
            // Catalog entries matched by a request are removed from this copy, so they are not
            // appended a second time by the trailing loop.
            List<SystemField> remainingList = new List<SystemField>(systemFields);
            if (requiredFields != null)
            {
                foreach (string s in requiredFields)
                {
                    // The split happens at the first dot. Example: "Doc.FileName" gives class
                    // "Doc" and field "FileName", while "FileName" alone gives no class.
                    int index = s.IndexOf(".");
                    string className = null;
                    string fieldName = null;
                    if (index >= 0)
                    {
                        className = s.Substring(0, index);
                        fieldName = s.Substring(index + 1, s.Length - index - 1);
                    }
                    else
                    {
                        fieldName = s;
                    }
                    bool matchFound = false;
                    foreach (SystemField f in remainingList)
                    {
                        // Matching is exact and case-sensitive against either the document name or
                        // the folder name. A second request for the same name finds no remaining
                        // entry and so takes the fallback path.
                        if (fieldName == f.DocumentPropName ||
                        fieldName == f.FolderPropName)
                        {
                            fieldDisplayInfos.Add(FieldDisplayInfoHelper.CreateSystemProperty(f.DocumentPropName, f.FolderPropName, culture, f.ResourceIdentifier, f.VisibleIfNoView, f.ImageField));
                            // The list changes during the foreach, but break follows at once, so
                            // the enumerator never advances over the changed list.
                            remainingList.Remove(f);
                            matchFound = true;
                            break;
                        }
                    }
                    // With a class prefix the fallback is a hidden required column; without one it
                    // is a system column that uses the same name for documents and folders.
                    if (!matchFound)
                    {
                        // Fallback on Default Node
                        if (className != null)
                            fieldDisplayInfos.Add(CreateRequiredProperty(className, fieldName));
                        else
                            fieldDisplayInfos.Add(FieldDisplayInfoHelper.CreateSystemProperty(fieldName, fieldName, culture, null, false, false));
                    }
                }
            }

            // Any others that may not have been required
            foreach (SystemField f in remainingList)
            {
                // A requested field is added even when it is component-view only, because this
                // check applies only to the catalog entries that were not requested.
                if (!forComponentView && f.ForComponentViewOnly)
                    continue;
                fieldDisplayInfos.Add(CreateSystemProperty(f.DocumentPropName, f.FolderPropName, culture, f.ResourceIdentifier, f.VisibleIfNoView, f.ImageField));
            }
        }

        /// <summary>
        /// For a given list of FieldDisplayInfo classes, updates the associated DisplayClassPropertyList if the FieldDisplayInfo represents a system property
        /// </summary>
        /// <param name="fieldDisplayInfos">The list of field display infos to select properties from</param>
        /// <param name="dispClass2Properties">DisplayClassPropertyList to update if the field display info is a system field</param>
        public static void UpdateSelectProperties(List<FieldDisplayInfo> fieldDisplayInfos, DisplayClassPropertyList dispClass2Properties)
        {
            // Counts the hidden system columns; this count is compared with the list size below to
            // detect that no column is visible.
            int numNodeHidenSystemProps = 0;
            foreach (FieldDisplayInfo fieldDisplayInfo in fieldDisplayInfos)
            {
                if (fieldDisplayInfo.CustomAttributes == null)
                    continue;
                if (!fieldDisplayInfo.CustomAttributes.ContainsKey(KEY_SYSTEM_FIELD))
                    continue;
                // The attribute is unboxed as bool, so a value of any other type under this key
                // throws.
                bool isSysField = (bool)fieldDisplayInfo.CustomAttributes[KEY_SYSTEM_FIELD];
                if (!isSysField)
                    continue;
                if (fieldDisplayInfo.Visible == false)
                    ++numNodeHidenSystemProps;
                if (fieldDisplayInfo.FieldDisplayInfoTable.ContainsKey(PropertyHelper.DMSDocumentClass))
                {
                    FieldDisplayInfo docFieldInfo = fieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSDocumentClass] as FieldDisplayInfo;
                    // Each accessor string is registered as-is as a direct property of its class.
                    // The indexer creates the class entry the first time it is used.
                    dispClass2Properties[PropertyHelper.DMSDocumentClass].AddProperty(null, docFieldInfo.PropertyAccessor);
                }
                if (fieldDisplayInfo.FieldDisplayInfoTable.ContainsKey(PropertyHelper.DMSFolderClass))
                {
                    FieldDisplayInfo folderFieldInfo = fieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSFolderClass] as FieldDisplayInfo;
                    dispClass2Properties[PropertyHelper.DMSFolderClass].AddProperty(null, folderFieldInfo.PropertyAccessor);
                }
                if (fieldDisplayInfo.FieldDisplayInfoTable.ContainsKey(PropertyHelper.DMSCustomFolderClass))
                {
                    FieldDisplayInfo folderFieldInfo = fieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSCustomFolderClass] as FieldDisplayInfo;
                    dispClass2Properties[PropertyHelper.DMSCustomFolderClass].AddProperty(null, folderFieldInfo.PropertyAccessor);
                }
                if (fieldDisplayInfo.FieldDisplayInfoTable.ContainsKey(PropertyHelper.DMSCustomLinkClass))
                {
                    FieldDisplayInfo folderFieldInfo = fieldDisplayInfo.FieldDisplayInfoTable[PropertyHelper.DMSCustomLinkClass] as FieldDisplayInfo;
                    dispClass2Properties[PropertyHelper.DMSCustomLinkClass].AddProperty(null, folderFieldInfo.PropertyAccessor);
                }
            }

            // if nothing in this content group is visibile (otherwise the column headings are empty)
            // Then show fields specified to be visible if no view.
            if (numNodeHidenSystemProps == fieldDisplayInfos.Count)
            {
                foreach (FieldDisplayInfo fieldDisplayInfo in fieldDisplayInfos)
                {
                    if (fieldDisplayInfo.CustomAttributes != null && fieldDisplayInfo.CustomAttributes.ContainsKey(PropertyHelper.VISIBLE_IF_NO_VIEW))
                    {
                        fieldDisplayInfo.Visible = (bool)fieldDisplayInfo.CustomAttributes[PropertyHelper.VISIBLE_IF_NO_VIEW];
                    }
                }
            }
        }

        private static void ProcessCachedViewColumns(CachedView cachedView, List<FieldDisplayInfo> fieldDisplayInfos)
        {
            FieldDisplayInfo fieldInfo;
            // A cached column that matches an existing field replaces that field's position: the
            // field is removed and appended again at the end. Unmatched existing fields stay in
            // front in their original order, and the cached columns follow in cached order.
            foreach (CachedColumn cc in cachedView.CachedColumns)
            {
                fieldInfo = FindFieldDisplayInfo(fieldDisplayInfos, cc.Mappings);
                if (fieldInfo == null)
                {
                    // With no match, the cached column's own FieldDisplayInfo object goes into the
                    // list.
                    fieldInfo = cc.FieldInfo;
                }
                else
                {
                    fieldDisplayInfos.Remove(fieldInfo);
                    fieldInfo.Name = cc.FieldInfo.Name;
                    fieldInfo.Label = cc.FieldInfo.Label;
                    fieldInfo.Visible = cc.FieldInfo.Visible;
                    fieldInfo.Align = cc.FieldInfo.Align;
                    fieldInfo.Width = cc.FieldInfo.Width;
                    fieldInfo.ReadOnly = cc.FieldInfo.ReadOnly;
                    fieldInfo.Type = cc.FieldInfo.Type;
                    // Cached table entries and attributes overwrite matching keys, and other keys
                    // on the field are kept, so attributes such as the system-field flag stay in
                    // place.
                    foreach (DictionaryEntry entry in cc.FieldInfo.FieldDisplayInfoTable)
                    {
                        fieldInfo.FieldDisplayInfoTable[entry.Key] = entry.Value;
                    }
                    foreach (DictionaryEntry entry in cc.FieldInfo.CustomAttributes)
                    {
                        fieldInfo.CustomAttributes[entry.Key] = entry.Value;
                    }
                }
                // fieldInfo can only be null here when the cached column has no FieldInfo, and
                // such a column is not added.
                if (fieldInfo != null)
                    fieldDisplayInfos.Add(fieldInfo);
            }
        }

        /// <summary>
        /// Adds the NavNode field
        /// </summary>
        /// <param name="fieldDisplayInfos">The list of field display infos to add the NavNode field to</param>
        /// <param name="parentNode">The node who's GetRelatedNodes will be passed the Key of to construct its children</param>
        public static void AddNavNodeField(List<FieldDisplayInfo> fieldDisplayInfos, NavNode parentNode)
        {
            // Adds a hidden system column of type NavNode that carries the parent node in its
            // custom attributes.
            FieldDisplayInfo field = new FieldDisplayInfo();
            field.Type = typeof(NavNode);
            field.Name = PropertyHelper.ECSYSTEM_NODE;
            field.Visible = false;
            field.CustomAttributes[PropertyHelper.ECParentNode] = parentNode;
            field.CustomAttributes[KEY_SYSTEM_FIELD] = true;
            fieldDisplayInfos.Add(field);
        }
    
    }

    /// <summary>
    /// One catalog entry of systemFields, read by AddRequiredProperties.
    /// </summary>
    class SystemField
    {
        /// <summary>
        /// The parameter names match the field names, so this. is needed to assign the fields;
        /// ForComponentViewOnly stays false with this constructor.
        /// </summary>
        public SystemField(string DocumentPropName, string FolderPropName, string resourceId, bool VisibleIfNoView, bool ImageField)
        {
            this.DocumentPropName = DocumentPropName;
            this.FolderPropName = FolderPropName;
            this.VisibleIfNoView = VisibleIfNoView;
            this.ImageField = ImageField;
            ResourceIdentifier = resourceId;
        }

        public SystemField(string DocumentPropName, string FolderPropName, string resourceId, bool VisibleIfNoView, bool ImageField, bool ForComponentViewOnly)
            :this(DocumentPropName, FolderPropName, resourceId, VisibleIfNoView, ImageField)
        {
            this.ForComponentViewOnly = ForComponentViewOnly;
        }

        public string DocumentPropName;
        public string FolderPropName;
        public string ResourceIdentifier;
        public bool VisibleIfNoView;
        public bool ImageField;
        public bool Included;
        public bool ForComponentViewOnly;
    }

    /// <summary>
    /// Holds one view's column instances, its per-class property list, its cached columns and its
    /// interface layout id.
    /// </summary>
    class CachedView
    {
        internal IECInstance[] Columns;
        internal DisplayClassPropertyList DispClass2Properties;
        internal CachedColumn[] CachedColumns;
        internal int InterfaceLayoutId;
    }

    /// <summary>
    /// Node of a join tree: the root has no JoinInfo, and each child is one relationship step
    /// holding the properties read at that step.
    /// </summary>
    class JoinHierarchyItem
    {
        public SingleJoinInfo JoinInfo;
        public List<JoinHierarchyItem> RelPathJoins = new List<JoinHierarchyItem>();
        public List<string> SimpleProperties = new List<string>();
        /// <summary>
        /// Always adds a new child; reusing an existing child with the same path is done by
        /// DisplayClassProperties.AddProperty.
        /// </summary>
        public JoinHierarchyItem AddJoin(SingleJoinInfo join)
        {
            JoinHierarchyItem rVal = new JoinHierarchyItem();
            rVal.JoinInfo = join;
            RelPathJoins.Add(rVal);
            return rVal;
        }

        /// <summary>
        /// Duplicate property names are ignored, so each one is selected only once at a node.
        /// </summary>
        public void AddProperty(string propName)
        {
            if (!SimpleProperties.Contains(propName))
                SimpleProperties.Add(propName);
        }
    }

    class DisplayClassProperties
    {
        Bentley.ECSystem.Repository.RepositoryConnection m_connection;
        JoinHierarchyItem m_relPathJoins = new JoinHierarchyItem();

        public DisplayClassProperties(Bentley.ECSystem.Repository.RepositoryConnection connection)
        {
            m_connection = connection;
        }

        /// <summary>
        /// Walks the relationship path from the root, reusing a child with the same relationship
        /// class, target class and direction, and creating one otherwise. Example: one step with
        /// RelationshipClass "A", Direction 0 and ToClass "B" plus the property "P" goes under a
        /// forward A/B node and returns "A$P". Without a path, the property is stored at the root
        /// and its plain name is returned.
        /// </summary>
        public string AddProperty(ECArrayValue relationPath, string propertyName)
        {
            if (relationPath == null || relationPath.Count == 0)
            {
                m_relPathJoins.AddProperty(propertyName);
                return propertyName;
            }
            string accessor = "";
            JoinHierarchyItem currItem = m_relPathJoins;
            foreach (ECStructValue structVal in relationPath)
            {
                string relClass = structVal["RelationshipClass"].StringValue;
                // Direction 0 means forward, and any other value means backward.
                RelatedInstanceDirection dir = structVal["Direction"].IntValue == 0 ? RelatedInstanceDirection.Forward : RelatedInstanceDirection.Backward;
                string classTo = structVal["ToClass"].StringValue;
                SingleJoinInfo singleJoin = new SingleJoinInfo(relClass, classTo, dir);
                JoinHierarchyItem parentItem = null;
                foreach (JoinHierarchyItem item in currItem.RelPathJoins)
                {
                    if (singleJoin.IsSamePath(item.JoinInfo))
                    {
                        parentItem = item;
                        break;
                    }
                }
                if (parentItem != null)
                {
                    currItem = parentItem;
                }
                else
                {
                    currItem = currItem.AddJoin(singleJoin);
                }
                // The accessor holds only the relationship class names, so paths that differ only
                // in direction or target class give the same accessor string.
                accessor += relClass + "$";
            }
            accessor += propertyName;
            currItem.AddProperty(propertyName);
            return accessor;
        }
        /// <summary>
        /// Returns only the properties read directly on the class; properties reached through
        /// relationships are selected by AddedRelatedClasses.
        /// </summary>
        public string[] Properties
        {
            get { return m_relPathJoins.SimpleProperties.ToArray();  }
        }

        public void AddedRelatedClasses(ECQuery query)
        {
            AddedRelatedClasses(query, "", m_relPathJoins.RelPathJoins);
        }

        /// <summary>
        /// Used for recursion
        /// </summary>
        public void AddedRelatedClasses(ECQuery query, string parentAccessor, List<JoinHierarchyItem> joinArray)
        {
            // Depth-first: a node's children are selected before the node itself, and each level's
            // accessor extends the parent's with the formatted specifier and a dot. Example: a
            // two-step path gives "spec1.spec2" for the inner node.
            if (joinArray == null || joinArray.Count == 0)
                return;
            for (int i = 0; i < joinArray.Count; ++i)
            {
                JoinHierarchyItem item = joinArray[i];
                string name = RelatedClassSpecifier.FormatString(item.JoinInfo.RelationClass, item.JoinInfo.Direction, item.JoinInfo.ClassTo);
                AddedRelatedClasses(query, parentAccessor + name + ".", item.RelPathJoins);
                QueryHelper.SelectRelatedProperties(query, PersistenceServiceFactory.GetService().GetSchemaContext(m_connection),
                     parentAccessor + name, item.SimpleProperties.ToArray());
            }
        }
    }

    class DisplayClassPropertyList
    {
        Bentley.ECSystem.Repository.RepositoryConnection m_connection;
        public string CurrentViewId;

        public DisplayClassPropertyList(Bentley.ECSystem.Repository.RepositoryConnection connection)
        {
            m_connection = connection;
        }

        Hashtable m_dispClass2Prop = new System.Collections.Hashtable();
        /// <summary>
        /// Reading an unknown class name creates and stores an empty entry, so the getter never
        /// returns null for a name it created.
        /// </summary>
        public DisplayClassProperties this[string className]
        {
            get
            {
                if (!m_dispClass2Prop.ContainsKey(className))
                    m_dispClass2Prop[className] = new DisplayClassProperties(m_connection);
                return m_dispClass2Prop[className] as DisplayClassProperties;
            }
            set
            {
                m_dispClass2Prop[className] = value;
            }
        }
    }

    class SingleJoinInfo
    {
        string m_relClassName;
        string m_classToName;
        RelatedInstanceDirection m_direction;
        public SingleJoinInfo(string relClass, string classTo, RelatedInstanceDirection dir)
        {
            m_relClassName = relClass;
            m_classToName = classTo;
            m_direction = dir;
        }

        public string RelationClass { get { return m_relClassName; } set { m_relClassName = value; } }
        public string ClassTo { get { return m_classToName; } set { m_classToName = value; } }
        public RelatedInstanceDirection Direction { get { return m_direction; } set { m_direction = value; } }

        /// <summary>
        /// Two steps are the same when the relationship class, target class and direction are all
        /// equal; the string comparisons are ordinal and case-sensitive.
        /// </summary>
        public bool IsSamePath(SingleJoinInfo rhs)
        {
            if (this.RelationClass != rhs.RelationClass)
                return false;
            if (this.ClassTo != rhs.ClassTo )
                return false;
            if (this.Direction != rhs.Direction)
                return false;
            return true;
        }
    }

    class DispClassJoinInfo
    {
        List<SingleJoinInfo> m_joins;
        List<string> m_properties = new List<string>();
        public DispClassJoinInfo(List<SingleJoinInfo> joins)
        {
            m_joins = joins;
        }

        public void AddProperty(string propName)
        {
            // Unlike JoinHierarchyItem, this keeps duplicate property names.
            m_properties.Add(propName);
        }

        /// <summary>
        /// Each read builds a new array from the lists, so changing the array does not change this
        /// object.
        /// </summary>
        public string[] Properties { get { return m_properties.ToArray(); } }
        public SingleJoinInfo[] Joins { get { return m_joins.ToArray(); } }
    }
}
