/*
 * Extends HookedTableCollection with fifteen static factory methods, each turning a hooked table
 * entry and the private data layer into a new phase-two event processor of one concrete type. All
 * fifteen share the shape (HookedTableEntry, IPrivateDataLayer) returning IPhaseTwoEventProcessor,
 * so any of them fits one delegate type. The factories keep no state and pass both arguments
 * straight to the processor's constructor.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// Tables hooking information with context related meta-data
    /// </summary>
    internal class HookedTableCollectionDms : HookedTableCollection
    {
        #region Hooked Table at any level

        /// <summary>
        /// Each call builds a fresh processor with nothing cached, so two calls with the same entry
        /// give two separate instances.
        /// </summary>
        static private IPhaseTwoEventProcessor CreateDocumentEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DocumentEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateProjectEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new ProjectEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateDmsProjPropEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DmsProjPropEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateProjectSpacesRecordEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new ProjectSpacesRecordEventProcessor(tabInfo, api); }
        /// <summary>
        /// The returned processor is typed only as IPhaseTwoEventProcessor, so callers see none of
        /// the concrete type's extra members.
        /// </summary>
        static private IPhaseTwoEventProcessor CreateUserEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new UserEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateWorkflowStateEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new WorkflowStateEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateWorkflowEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new WorkflowEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateWorkflowEntryEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new WorkflowEntryEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateEnvironmentEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new EnvironmentEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateTablesEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new TablesEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateColumnsEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new ColumnsEventProcessor(tabInfo, api); }
        /// <summary>
        /// The four Ods factories differ only in the concrete type they return; tabInfo and api
        /// reach each constructor unchanged.
        /// </summary>
        static private IPhaseTwoEventProcessor CreateOdsClassEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new OdsClassEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateOdsClassAttributeEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new OdsClassAttributeEventProcessor(tabInfo, api); }
        static private IPhaseTwoEventProcessor CreateOdsAttributeEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new OdsAttributeEventProcessor(tabInfo, api); }
        /// <summary>
        /// Like the others, this does no null check on tabInfo or api, so what happens on null is
        /// up to the constructor.
        /// </summary>
        static private IPhaseTwoEventProcessor CreateOdsAttributeDbEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new OdsAttributeDbEventProcessor(tabInfo, api); }
        
        #endregion
    } 
}
