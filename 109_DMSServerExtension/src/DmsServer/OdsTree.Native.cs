// More of ODSApi whose bodies were native, as the in-DMS providers (032) call it: the ODS tree of a project, custom
// views, related documents and components of documents, format strings and pictures of ODS classes and folders.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using Bentley.ECObjects.Instance;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>The item types of ODS instances that annotate documents.</summary>
    public enum ODSItemTypes
    {
        ODS_NORMAL = 0,
        ODS_PHYSICAL_ANNOTATION = 1,
        ODS_ABSTRACT_ANNOTATION = 2,
    }

    public partial class OdsNode
    {
        /// <summary>Whether the node has children: the root of a project has the project's instances, an instance none.</summary>
        public bool HasChildren { get; set; }
    }

    public partial class ODSApi
    {
        private static OdsNode ToNode(RepositoryConnection connection, OdsInstanceRow row)
        {
            return new OdsNode(connection, OdsNode.INSTANCE, row.Label, row.InstanceId, row.ClassId, row.InstanceId, row.ProjectId, 0, 0);
        }

        /// <summary>The children of an ODS tree node: below a project's root, the ODS instances of the project.</summary>
        public static OdsNode[] GetOdsTreeChildNodeList(RepositoryConnection connection, ECTypedKey key)
        {
            OdsNode parent = OdsNode.Parse(connection, key);
            List<OdsNode> children = new List<OdsNode>();
            if (OdsNode.INVALID != parent.nodeType)
                return children.ToArray();
            foreach (OdsInstanceRow row in ReadInstances(0))
            {
                if (row.ProjectId == parent.projectId)
                    children.Add(ToNode(connection, row));
            }
            return children.ToArray();
        }

        /// <summary>The ODS tree node of an ODS-backed instance (null where the ODS holds no such instance).</summary>
        public static OdsNode GetNodeForOdsInstance(RepositoryConnection connection, IECInstance instance)
        {
            int classId, instanceId;
            if (!TryParseInstanceKey(instance, out classId, out instanceId))
                return null;
            OdsInstanceRow row = ReadInstances(classId).Find(r => r.InstanceId == instanceId);
            return null == row ? null : ToNode(connection, row);
        }

        /// <summary>The label, class, instance and project of the ODS instance a node key names.</summary>
        public static bool GetOdsInstanceInfo(RepositoryConnection connection, ECTypedKey key, ref string label, ref int classId, ref int instanceId, ref int projectId)
        {
            OdsNode node = OdsNode.Parse(connection, key);
            int wantedClass = node.classId, wantedInstance = node.instanceId;
            OdsInstanceRow row = ReadInstances(wantedClass).Find(r => r.InstanceId == wantedInstance);
            if (null == row)
                return false;
            label = row.Label;
            classId = row.ClassId;
            instanceId = row.InstanceId;
            projectId = row.ProjectId;
            return true;
        }

        /// <summary>
        /// The custom views of a node's class: rows of the table "odscustomviews" (class id, view id, display location,
        /// label, name format, value format, flags).
        /// </summary>
        public static unsafe ArrayList GetCustomViewInfo(RepositoryConnection connection, OdsNode node)
        {
            ArrayList views = new ArrayList();
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("odscustomviews", "1=" + node.classId.ToString(CultureInfo.InvariantCulture));
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(rows); i++)
                {
                    OdsCustomView view = new OdsCustomView
                    {
                        id = Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 2, i),
                        lDisplayLocation = Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 3, i),
                        tchLabel = new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 4, i)),
                        tchName = new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 5, i)),
                        tchValue = new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 6, i)),
                        lFlags = Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 7, i),
                    };
                    OdsInstanceRow row = ReadInstances(node.classId).Find(r => r.InstanceId == node.instanceId);
                    view.categories = null == row ? new InstanceCatEntry[0]
                        : new[] { new InstanceCatEntry { categoryName = Evaluate(view.tchName, row), classId = row.ClassId, instanceId = row.InstanceId } };
                    views.Add(view);
                }
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
            return views;
        }

        /// <summary>The documents an ODS instance belongs to: those whose GUID is its document GUID.</summary>
        public static unsafe ArrayList GetRelatedDocuments(RepositoryConnection connection, int classId, int instanceId)
        {
            ArrayList related = new ArrayList();
            OdsInstanceRow row = ReadInstances(classId).Find(r => r.InstanceId == instanceId);
            if (null == row || string.IsNullOrEmpty(row.DocumentGuid))
                return related;
            List<string> keys = new List<string>();
            _DMSBUFFER* documents = Module1.aaApi_SelectDocumentDataBuffer(-1, 0);
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(documents); i++)
                {
                    Guid guid = Utilities.ConvertLPCGUIDToGuid(Module1.aaApi_DmsDataBufferGetGuidProperty(documents, DmsColumns.DocumentGuid, i));
                    if (string.Equals(guid.ToString("B"), row.DocumentGuid, StringComparison.OrdinalIgnoreCase))
                        keys.Add(DmsUtilities.CreateDocumentKey(Module1.aaApi_DmsDataBufferGetNumericProperty(documents, DmsColumns.ProjectId, i), Module1.aaApi_DmsDataBufferGetNumericProperty(documents, DmsColumns.Id, i)));
                }
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(documents);
            }
            if (keys.Count > 0)
                related.Add(new OdsRelatedDocuments { documentIds = keys.ToArray(), strName = row.Label });
            return related;
        }

        /// <summary>The components of a document by ODS class: for each class, the ids of its instances that belong to the document.</summary>
        public static unsafe Dictionary<int, List<string>> GetDocumentComponents(RepositoryConnection connection, ECTypedKey documentKey)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(documentKey.InstanceId, out projectId, out documentId);
            string guid;
            _DMSBUFFER* document = Module1.aaApi_SelectDocumentDataBuffer(projectId, documentId);
            try
            {
                if (Module1.aaApi_DmsDataBufferGetCount(document) <= 0)
                    return null;
                guid = Utilities.ConvertLPCGUIDToGuid(Module1.aaApi_DmsDataBufferGetGuidProperty(document, DmsColumns.DocumentGuid, 0)).ToString("B");
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(document);
            }
            Dictionary<int, List<string>> components = new Dictionary<int, List<string>>();
            foreach (OdsInstanceRow row in ReadInstances(0))
            {
                if (!string.Equals(row.DocumentGuid, guid, StringComparison.OrdinalIgnoreCase))
                    continue;
                if (!components.ContainsKey(row.ClassId))
                    components[row.ClassId] = new List<string>();
                components[row.ClassId].Add(row.InstanceId.ToString(CultureInfo.InvariantCulture));
            }
            return components;
        }

        /// <summary>
        /// The EC format string that labels the instances of an ODS class: the label format of its row of the table
        /// "odsclasses" (column 5, an ODS format), else their Name.
        /// </summary>
        public static unsafe string GetClassECFormatStr(RepositoryConnection connection, int classId)
        {
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("odsclasses", "1=" + classId.ToString(CultureInfo.InvariantCulture));
            try
            {
                string format = Module1.aaApi_DmsDataBufferGetCount(rows) > 0 ? new string(Module1.aaApi_DmsDataBufferGetStringProperty(rows, 5, 0)) : null;
                return string.IsNullOrEmpty(format) ? "${Name}" : OdsToECFormatString(connection, format);
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
        }

        /// <summary>An ODS format (#n, @name, @"name") as an EC format string (${name}), as the mapper reads it.</summary>
        public static string OdsToECFormatString(RepositoryConnection connection, string odsFormat)
        {
            if (null == odsFormat)
                return null;
            return odsFormatStrParser.Replace(odsFormat, match =>
                "${" + (match.Groups[2].Success ? match.Groups[2].Value : match.Groups[3].Success ? match.Groups[3].Value : "#" + match.Groups[1].Value) + "}");
        }

        public static Image GetClassImage(RepositoryConnection connection, string className) => IconFile("odsclass_" + className);

        public static Image GetFolderImage(RepositoryConnection connection, int folderId) => IconFile("odsfolder_" + folderId.ToString(CultureInfo.InvariantCulture));

        /// <summary>The data source's picture of that name, null where it has none.</summary>
        internal static Image IconFile(string name)
        {
            string path = IconPath(name);
            return null == path ? null : Image.FromFile(path);
        }

        /// <summary>Where the data source keeps its picture of that name, null where it has none.</summary>
        internal static unsafe string IconPath(string name)
        {
            char[] path = new char[4096];
            fixed (char* buffer = path)
                return 0 == Module1.aaApi_GetIconFile(name, buffer, path.Length) ? null : new string(buffer);
        }
    }
}
