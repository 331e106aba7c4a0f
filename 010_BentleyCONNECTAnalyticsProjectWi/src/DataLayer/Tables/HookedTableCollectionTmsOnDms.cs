/*
 * Supplies phase-two event processor factories for transmittal, response, participant and Eb
 * tables. Every factory builds its processor with HierarchyType.ProjectSpace. Each factory has the
 * Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> shape that HookedTableEntry
 * takes as createPhaseTwoProcessor. The entry later calls that delegate from
 * CreatePhaseTwoProcessor, passing itself as tabInfo together with the data layer it was given.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.TmsOnDms.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// A collection of information about tables hooked by the plugin.
    /// </summary>
    class HookedTableCollectionTmsOnDms : HookedTableCollection
    {
        /// <summary>
        /// The base HookedTableCollection parameterless constructor runs implicitly before this
        /// empty body.
        /// </summary>
        public HookedTableCollectionTmsOnDms(System.Func<System.Guid> getUniqueContextFn)
        {
        }

        /// <summary>
        /// Being static and matching the delegate shape, this can be handed to HookedTableEntry as
        /// a method group; tabInfo and api reach the processor unchanged.
        /// </summary>
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForAccountP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            // ProjectSpace fixes the hierarchy the processor works in; the factories in this class
            // never choose another value.
            return new TrAccountEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForPackageFolderP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrPackageFolderEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForPackageItemP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrPackageItemEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForPackagePurposeP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrPackagePurposeEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForRecipientP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrRecipientEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForPackageP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrPackageEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForProjectParticipantP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrProjectParticipantEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        /// <summary>
        /// Creates Project phase two event processor.
        /// </summary>
        /// <param name="tabInfo">Table info of table to process.</param>
        /// <param name="api">The data layer proxy.</param>
        /// <returns>A new event processor.</returns>
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForProjectP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            // The fully qualified name selects the TmsOnDms.Phase2 project processor explicitly
            // instead of leaving TrProjectEventProcessor to the imported namespaces.
            return new EventProcessors.TmsOnDms.Phase2.TrProjectEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForResponseFileP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrResponseFileEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForResponseTypeP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrResponseTypeEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForResponseP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrResponseEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        /// <summary>
        /// The Eb factories follow the same pattern: one processor per table, built from the entry
        /// and data layer with ProjectSpace.
        /// </summary>
        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForEbIssueOrderP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrEbIssueOrderEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForEbOrgPersonP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrEbOrgPersonEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForEbOrganisationP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrEbOrganisationEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForEbPersonP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrEbPersonEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }

        private static IPhaseTwoEventProcessor CreatePhaseTwoProcessorForEbProjectP2(
            HookedTableEntry tabInfo, IPrivateDataLayer api)
        {
            return new TrEbProjectEventProcessor(tabInfo, api, HierarchyType.ProjectSpace);
        }
    }
}
