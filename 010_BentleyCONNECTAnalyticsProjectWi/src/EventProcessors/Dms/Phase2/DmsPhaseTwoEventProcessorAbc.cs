/*
 * Base for DMS phase-two processors that adds helpers turning integer foreign-key columns of a
 * distribution record into GUIDs of related DMS objects. Each helper reads the named columns from
 * the record's content data, converts them to integers and combines them with the target table's
 * object type under the unique context through UniqueIdentifier.FromNamespaceAndIds. A missing or
 * zero key gives null, except for documents, where it throws. The default trigger capture does
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {
    internal abstract class DmsPhaseTwoEventProcessorAbc : PhaseTwoEventProcessorAbc {
        protected DmsPhaseTwoEventProcessorAbc(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer) { }

        /// <summary>
        /// The GUID is built from the project GUID plus the fixed project-space class GUID and
        /// property ID, under the dms_projprop object type.
        /// </summary>
        public static Guid GetProjSpaceRefObjectGuid(Guid projectGuid, Guid uniqueContext) {
            var ids = new object[] { projectGuid, DmsSubscriptionDao.ProjectSpaceDataGuid, DmsSubscriptionDao.ProjectSpaceDataPropId };
            var projSpaceObjType = HookedTableCollection.Dms["dms_projprop"].ObjectType;
            return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, projSpaceObjType, ids.Cast<object>().ToArray());
        }

        public static Guid? GetForeignKeyGuid(DistributionRecordEntry revRecord, string table, IEnumerable<string> columns, Guid uniqueContext) {
            // Convert.ToInt32 turns a null column value into 0, so null keys end up in the zero
            // check below.
            var ids = columns.Select(c => Convert.ToInt32(revRecord.Record.Content.Data[c])).ToList();
            // Example: project 5 with item 0 gives null, and so does an empty column list; a
            // reference is resolved only when every key is non-zero.
            if (ids.Count == 0 || ids.Any(id => id == 0)) return null;
            var objType = HookedTableCollection.Dms[table].ObjectType;
            // The IDs keep the order of the columns, so passing the same values in a different
            // column order gives a different GUID.
            return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, objType, ids.Cast<object>().ToArray());
        }

        private Guid? GetForeignKeyGuid(DistributionRecordEntry revRecord, string table, string column, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, table, new[] { column }, uniqueContext);
        }

        protected Guid? GetUserGuid(DistributionRecordEntry revRecord, string column, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "dms_user", column, uniqueContext);
        }

        protected Guid? GetWorkflowGuid(DistributionRecordEntry revRecord, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "dms_work", "o_workflowno", uniqueContext);
        }

        protected Guid? GetClassGuid(DistributionRecordEntry revRecord, string column, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "ODS_CLASS", column, uniqueContext);
        }

        protected Guid? GetTableGuid(DistributionRecordEntry revRecord, string column, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "dms_tabs", column, uniqueContext);
        }

        protected Guid? GetAttributeGuid(DistributionRecordEntry revRecord, string column, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "ODS_ATTRIBUTE", column, uniqueContext);
        }

        protected Guid? GetWorkflowStateGuid(DistributionRecordEntry revRecord, Guid uniqueContext) {
            return GetForeignKeyGuid(revRecord, "dms_stat", "o_stateno", uniqueContext);
        }

        /// <summary>
        /// Unlike the other helpers, a document reference with a zero or null key throws
        /// KeyNotFoundException instead of returning null.
        /// </summary>
        public static Guid GetDocumentSurrogateGuid(DistributionRecordEntry revRecord, string projColumn, string itemColumn, Guid uniqueContext) {
            var guid = GetForeignKeyGuid(revRecord, "dms_doc", new[] { projColumn, itemColumn }, uniqueContext);
            if (guid == null)
                throw new KeyNotFoundException();
            return guid.Value;
        }
        /// <summary>
        /// An empty override, so DMS processors that do not override it consume trigger captures
        /// without any data layer call.
        /// </summary>
        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext, ObjectTypeCache objectTypeCache) { }
    }
}
