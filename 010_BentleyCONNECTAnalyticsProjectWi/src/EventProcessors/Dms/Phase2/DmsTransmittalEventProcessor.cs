/*
 * Handles transmittal rows as primary objects placed under the project named by their o_projguid
 * field. Each row goes through the base handler with the ProjectSpace and Project levels. On
 * delete, the row's hierarchy entry is dropped afterwards.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {
    class DmsTransmittalEventProcessor : PhaseTwoEventProcessorAbc {


        public DmsTransmittalEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            // A missing o_projguid key, a null value or a value that is not a GUID throws before
            // the base handler is called.
            var projGuid = new Guid((string)((IDictionary<string, object>)task.Object.Record.Content.Data)["o_projguid"]);
            HandleEventAsPrimaryObject(connection, task, HierarchyType.ProjectSpace, HierarchyType.Project,projGuid);
            // For deletes, removal happens only after the base handler has processed the event.
            if(task.EventOrigin == RevisionRecordOrigin.Delete) {
                this.CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }
    }
}
