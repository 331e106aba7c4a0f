// Own types and members of the in-DMS providers whose declarations were missing: names of properties and classes, the
// pictures and folder enumeration of the DMS server API, the root view, and the halves of the view retrievers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.UI;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using DMSServerExtension;
using DmsUtility;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>The pages of a document's attributes: its environment's attributes and its document code.</summary>
    internal enum AttributesPage
        {
        Attributes = 0,
        DocumentCode = 1,
        }

    /// <summary>The states of a repository connection, as the view provider compares them.</summary>
    internal static class DmsEnum
        {
        public enum RepoState
            {
            Closed = (int)ConnectionState.DoesNotExist,
            OpenedRw = (int)ConnectionState.Open,
            }
        }

    /// <summary>The names of the DMS classes and properties, and of the values that views and nodes carry.</summary>
    internal static class PropertyHelper
        {
        public const string DMSDocumentClass = "DMSDocument";
        public const string DMSFolderClass = "DMSFolder";
        public const string DMSCustomFolderClass = "DMSCustomFolder";
        public const string DMSCustomLinkClass = "DMSCustomLink";
        public const string DMSMonikerClassName = "DMSMoniker";
        public const string ECSYSTEM_KEY = "ECSYSTEM_KEY";
        public const string ECSYSTEM_NODE = "ECSYSTEM_NODE";
        public const string ECParentNode = "ECParentNode";
        public const string PWViewInstanceId = "PWViewInstanceId";
        public const string VISIBLE_IF_NO_VIEW = "VisibleIfNoView";
        public const string UsesJoinedTable = "UsesJoinedTable";
        public const string AccessPropName = "Access";
        public const string DmsStatusPropName = "DmsStatus";
        public const string GuidPropName = "ProjGuid";
        public const string ParentGuidPropName = "ParentGuid";
        public const string HasSubFoldersPropName = "HasSubFolders";
        public const string IsMasterPropName = "IsMaster";
        public const string IsOutToMePropName = "IsOutToMe";
        public const string IsRedlineMasterPropName = "IsRedlineMaster";
        public const string IsRefMasterPropName = "IsRefMaster";
        public const string IsSateliteMasterPropName = "IsSateliteMaster";
        public const string ItemTypePropName = "ItemType";
        public const string OriginalNoPropName = "OriginalNo";
        public const string SetTypePropName = "SetType";
        public const string TypePropName = "Type";
        public const string URLPropName = "URL";
        }

    /// <summary>The pictures that the data source holds (pictures named status_*, app_*_large/small and thumb_*).</summary>
    internal static class DMSIconRetriever
        {
        public static Image GetStatusIcon(RepositoryConnection connection, string status) => ODSApi.IconFile("status_" + status);

        public static void GetApplIcon(RepositoryConnection connection, int applicationId, ref Image largeImage, ref Image smallImage)
            {
            largeImage = ODSApi.IconFile("app_" + applicationId.ToString(CultureInfo.InvariantCulture) + "_large");
            smallImage = ODSApi.IconFile("app_" + applicationId.ToString(CultureInfo.InvariantCulture) + "_small");
            }

        public static Image GetThumbnail(RepositoryConnection connection, string documentKey) => ODSApi.IconFile("thumb_" + documentKey);

        /// <summary>When a document's thumbnail last changed: the time of its picture (null where it has none).</summary>
        public static string GetThumbnailTimestamp(RepositoryConnection connection, string documentGuid)
            {
            string path = ODSApi.IconPath("thumb_" + documentGuid);
            return null == path ? null : System.IO.File.GetLastWriteTimeUtc(path).Ticks.ToString(CultureInfo.InvariantCulture);
            }
        }

    /// <summary>Folders of the data source through the DMS server API.</summary>
    internal static class DmsNavigationHelper
        {
        /// <summary>Hands the folder to the callback: its id, parent, whether it has sub-folders, name and description (a number of 0 or less names none).</summary>
        public static unsafe void GetFolderInfo(RepositoryConnection connection, int projectNo, FolderEnumDelegate callback)
            {
            if (projectNo > 0)
                Report(Module1.aaApi_SelectProjectDataBuffer(0, projectNo), callback);
            }

        /// <summary>Hands each sub-folder of a folder (0 or less: the top folders) to the callback.</summary>
        public static unsafe void EnumerateSubfolders(RepositoryConnection connection, int parentProjectNo, FolderEnumDelegate callback)
            {
            Report(Module1.aaApi_SelectProjectDataBuffer(Math.Max(0, parentProjectNo), 0), callback);
            }

        private static unsafe void Report(_DMSBUFFER* folders, FolderEnumDelegate callback)
            {
            try
                {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(folders); i++)
                    {
                    int id = Module1.aaApi_DmsDataBufferGetNumericProperty(folders, DmsColumns.Id, i);
                    _DMSBUFFER* children = Module1.aaApi_SelectProjectDataBuffer(id, 0);
                    bool hasChildren = Module1.aaApi_DmsDataBufferGetCount(children) > 0;
                    Module1.aaApi_DmsDataBufferFree(children);
                    callback(id, Module1.aaApi_DmsDataBufferGetNumericProperty(folders, DmsColumns.ParentId, i), false, hasChildren,
                        new string(Module1.aaApi_DmsDataBufferGetStringProperty(folders, DmsColumns.Name, i)),
                        new string(Module1.aaApi_DmsDataBufferGetStringProperty(folders, DmsColumns.Description, i)));
                    }
                }
            finally
                {
                Module1.aaApi_DmsDataBufferFree(folders);
                }
            }
        }

    /// <summary>The root view of a repository: its navigation nodes with their label and description.</summary>
    internal static class ECViewHelper
        {
        public static void BuildNavNodeView(ECSession session, ECView ecView, IExtendedParameters contextMap)
            {
            ContentGroup group = new ContentGroup { Name = "NavNodes", Label = LocalizedStrings.ProjectWiseNavigationProvider, DisplayType = PresentationConstants.DISPLAYTYPE_FLEXIBLELIST };
            group.FieldDisplayInfos.Add(new FieldDisplayInfo("Label", "Name", true, true, "Label", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string)));
            group.FieldDisplayInfos.Add(new FieldDisplayInfo("Description", "Description", true, true, "Description", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string)));
            group.CustomAttributes["Mapper"] = typeof(NavNodeViewMapper).FullName;
            ecView.Id = "RootView";
            ecView.Label = LocalizedStrings.ProjectWiseNavigationProvider;
            ecView.ContentGroups.Add(group);
            }
        }

    partial class FieldDisplayInfoHelper
        {
        /// <summary>
        /// The properties that a view's columns show, by the class that shows them: each column (a CachedColumn) gets the
        /// field of each class that one of its mapped properties (DisplayClass, Property, RelationshipPath) stands in; the
        /// fields then take the columns' names, labels, visibility and order (ProcessCachedViewColumns).
        /// </summary>
        public static DisplayClassPropertyList ProcessViewColumns(RepositoryConnection connection, CachedView view, List<FieldDisplayInfo> fieldDisplayInfos)
            {
            DisplayClassPropertyList list = new DisplayClassPropertyList(connection);
            List<CachedColumn> columns = new List<CachedColumn>();
            foreach (IECInstance row in view.Columns ?? new IECInstance[0])
                {
                CachedColumn column = new CachedColumn(row);
                if (null == column.Mappings)
                    continue;
                foreach (ECStructValue mapping in column.Mappings)
                    {
                    string className = mapping["DisplayClass"].StringValue;
                    string accessor = list[className].AddProperty(mapping["RelationshipPath"] as ECArrayValue, mapping["Property"].StringValue);
                    column.FieldInfo.FieldDisplayInfoTable[className] = new FieldDisplayInfo(column.FieldInfo.Name, column.FieldInfo.Label, true, true, accessor,
                        PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
                    }
                columns.Add(column);
                }
            view.CachedColumns = columns.ToArray();
            view.DispClass2Properties = list;
            ProcessCachedViewColumns(view, fieldDisplayInfos);
            return list;
            }
        }

    public abstract partial class BaseViewRetriever
        {
        /// <summary>Gives a field the length of its property (its DMS_FIELDLENGTH attribute); false where the property has none.</summary>
        protected static bool SetFieldLength(RepositoryConnection connection, FieldDisplayInfo fieldDisplayInfo, IECClass classDef)
            {
            IECProperty property = null == fieldDisplayInfo.PropertyAccessor ? null : classDef[fieldDisplayInfo.PropertyAccessor];
            IECInstance length = property?.GetCustomAttributes("DMS_FIELDLENGTH");
            IECPropertyValue value = length?.GetPropertyValue("VALUE");
            if (null == value)
                return false;
            fieldDisplayInfo.CustomAttributes["MaxLength"] = value.IntValue;
            return true;
            }

        /// <summary>Adds a field for each property of a component class, in the category given.</summary>
        protected void AddComponentFields(RepositoryConnection connection, List<FieldDisplayInfo> fieldDisplayInfos, IECSchema schema, IECClass componentClass, IECInstance category, bool readOnly)
            {
            foreach (IECProperty property in componentClass)
                {
                string label = property.Name;
                ECNameValidation.DecodeFromValidName(ref label);
                FieldDisplayInfo field = new FieldDisplayInfo(property.Name, label, true, readOnly, property.Name, PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
                if (null != category)
                    field.CustomAttributes[category.ClassDefinition.Name] = category;
                fieldDisplayInfos.Add(field);
                }
            }
        }

    internal partial class DocumentViewRetriever
        {
        /// <summary>
        /// The attribute pages of an environment: its attributes on the attribute page, the DocumentCode attribute on the
        /// code page (where the code is collected); each a property to select and a field to show.
        /// </summary>
        private CachedAttributeLayout CollectAttributeFields(RepositoryConnection connection, IECSchema staticSchema, IECClass environmentClass, string environmentId,
            string interfaceId, bool readOnly, bool finalStatus, ECTypedKey contextNodeKey, bool collectCodeFields, bool documentSpecified)
            {
            CachedAttributeLayout layout = new CachedAttributeLayout();
            foreach (IECProperty property in environmentClass)
                {
                AttributesPage pageKind = "DocumentCode" == property.Name ? AttributesPage.DocumentCode : AttributesPage.Attributes;
                if (AttributesPage.DocumentCode == pageKind && !collectCodeFields)
                    continue;
                CachedAttributePage page;
                if (!layout.Pages.TryGetValue(pageKind, out page))
                    layout.Pages[pageKind] = page = new CachedAttributePage();
                string label = property.Name;
                ECNameValidation.DecodeFromValidName(ref label);
                page.SelectProperties.Add(property);
                page.FieldDisplayInfos.Add(new FieldDisplayInfo(property.Name, label, true, readOnly || finalStatus,
                    RelatedClassSpecifier.FormatString("DocumentEnvironment", RelatedInstanceDirection.Forward, environmentClass.Name) + "." + property.Name,
                    PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string)));
                }
            return 0 == layout.Pages.Count ? null : layout;
            }
        }

    internal partial class FolderViewRetriever
        {
        /// <summary>A list of a folder's sub-folders and documents with their names and descriptions, and the columns of the folder's view.</summary>
        private ContentGroup GetFolderListView(NavNode navNode, string[] classIdsIn, string[] classIdsEx, string displayType)
            {
            RepositoryConnection connection = GetViewData.Connection;
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, PersistenceServiceFactory.GetService().GetSchemaContext(connection));
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();
            AddRequiredProperties(fieldDisplayInfos);
            ContentGroup group = new ContentGroup { Name = "FolderList", Label = "Folder List", DisplayType = displayType, Queries = new List<ECQuery>() };
            group.CustomAttributes["PWViewInstanceId"] = GetViewDisplayInfo(connection, schema, Utility.GetViewCriteria(schema, navNode.Key), fieldDisplayInfos).CurrentViewId;
            foreach (string[] child in new[] { new[] { "DMSFolder", "FolderParent" }, new[] { "DMSDocument", "DocumentParent" } })
                {
                ECQuery query = QueryHelper.CreateQuery(schema, child[0]);
                query.SelectClause.SelectAllProperties = true;
                ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema, child[1], RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression(navNode.Key.InstanceId));
                group.Queries.Add(query);
                }
            group.FieldDisplayInfos = fieldDisplayInfos;
            return group;
            }

        /// <summary>The property pane of a folder: its name and description (read-only where the user may not change folders), and its project's properties.</summary>
        private ContentGroup GetFolderPropertyView(RepositoryConnection connection, NavNode navNode, bool isProject, string[] requiredFields, string[] classIdsIn, string[] classIdsEx, IExtendedParameters contextData)
            {
            object schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(connection);
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            bool readOnly = !UserSettings.GetInstance(connection).CanModifyFolder;
            ContentGroup group = new ContentGroup { Name = "FolderProperties", Label = LocalizedStrings.ViewLabel_FolderProperties, DisplayType = PresentationConstants.DISPLAYTYPE_PROPERTYPANE, Queries = new List<ECQuery>() };
            IECInstance category = ECPropertyPane.CreateCategory("Folder", LocalizedStrings.CategoryLabel_Folder, LocalizedStrings.CategoryDescription_Folder, 400000);
            foreach (string property in new[] { "Name", "Description" })
                {
                FieldDisplayInfo field = new FieldDisplayInfo(property, property, true, readOnly, property, PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
                field.CustomAttributes[category.ClassDefinition.Name] = category;
                group.FieldDisplayInfos.Add(field);
                }
            ECQuery query = QueryHelper.CreateQuery(schema, "DMSFolder");
            query.SelectClause.SelectAllProperties = true;
            query.WhereExpressions(new ECInstanceIdExpression(navNode.Key.InstanceId));
            group.Queries.Add(query);
            if (isProject)
                {
                ContentGroup project = GetProjectPropertiesGroup(connection, schema, schemaContext, navNode, readOnly);
                if (null != project)
                    group.ContentGroups.Add(project);
                }
            return group;
            }

        /// <summary>The pane of a new folder below the node: its name (a free one) and description.</summary>
        private ContentGroup GetNewFolderView(RepositoryConnection connection, NavNode navNode, string[] requiredFields, IExtendedParameters contextData)
            {
            ContentGroup group = new ContentGroup { Name = "NewFolder", Label = LocalizedStrings.ViewLabel_NewFolderProperties, DisplayType = PresentationConstants.DISPLAYTYPE_PROPERTYPANE };
            FieldDisplayInfo name = new FieldDisplayInfo("Name", "Name", true, false, "Name", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            name.CustomAttributes[FieldDisplayInfo.DEFAULT_VALUE] = Utilities.GenerateNewFolderName(connection, navNode.Key.InstanceId);
            group.FieldDisplayInfos.Add(name);
            group.FieldDisplayInfos.Add(new FieldDisplayInfo("Description", "Description", true, false, "Description", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string)));
            return group;
            }
        }
    }
