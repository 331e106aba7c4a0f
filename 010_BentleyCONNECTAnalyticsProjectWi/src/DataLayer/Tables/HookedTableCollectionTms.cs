/*
 * Keeps a fixed set of factory delegates, one for each kind of transmittal record, and builds each
 * one once when the type is first used. Each delegate takes a HookedTableEntry and an
 * IPrivateDataLayer and returns a new IPhaseTwoEventProcessor for them. The static constructor
 * assigns all nineteen before any other static member of this type runs, so none of them is null
 * when read afterwards. Every call of a delegate creates a fresh processor; no instance is cached
 * or shared.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
	/// Class to manage an internal collection of HookedTable objects. Provides API for enumerating the
	/// tables, and for accessing individually by table name.
	/// </summary>
	internal class HookedTableCollectionTms : HookedTableCollection
	{
        #region Event processor factories

        /// <summary>
        /// Private, static and assigned only in the static constructor, so these factories are
        /// shared by every instance of the collection and keep the same value for the life of the
        /// application domain.
        /// </summary>
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createAccountProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createPackageFolderProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createPackageItemProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createPackagePurposeProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createRecipientProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createPackageProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createProjectParticipantProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createProjectProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createResponseFileProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createResponseTypeProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createResponseProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createEbIssueOrderProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createEbOrgPersonProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createEbOrganisationProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createEbPersonProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createEbProjectProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createSourceRepositoryProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createProjectAdProcessor;
        private static Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createProjectOwnerProcessor;

        #endregion

        #region Static constructor

        /// <summary>
        /// The runtime runs this once, before the first instance is created or a static member is
        /// touched. Adding a new factory field without assigning it here leaves it null.
        /// </summary>
        static HookedTableCollectionTms()
        {
            // Fifteen of the lambdas pass Dao.HierarchyType.Project as a third argument, so those
            // processors are built for the project hierarchy rather than receiving the level from
            // the caller.
            createAccountProcessor =
                (tabInfo, api) =>
                    new TrAccountEventProcessor(tabInfo, api, Dao.HierarchyType.Project);
            createPackageFolderProcessor =
                (tabInfo, api) =>
                    new TrPackageFolderEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createPackageItemProcessor =
                (tabInfo, api) =>
                    new TrPackageItemEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createPackagePurposeProcessor =
                (tabInfo, api) =>
                    new TrPackagePurposeEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createRecipientProcessor =
                (tabInfo, api) =>
                    new TrRecipientEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createPackageProcessor =
                (tabInfo, api) =>
                    new TrPackageEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createProjectParticipantProcessor =
                (tabInfo, api) =>
                    new TrProjectParticipantEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            // Unlike most of the others, the project processor is built from the table entry and
            // data layer alone, with no hierarchy type argument.
            createProjectProcessor =
                (tabInfo, api) =>
                    new TrProjectEventProcessor(tabInfo, api);
            createResponseFileProcessor =
                (tabInfo, api) =>
                    new TrResponseFileEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createResponseTypeProcessor =
                (tabInfo, api) =>
                    new TrResponseTypeEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createResponseProcessor =
                (tabInfo, api) =>
                    new TrResponseEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            // The five Eb factories follow the same shape as the transmittal ones above: table
            // entry, data layer and the project hierarchy.
            createEbIssueOrderProcessor =
                (tabInfo, api) =>
                    new TrEbIssueOrderEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createEbOrgPersonProcessor =
                (tabInfo, api) =>
                    new TrEbOrgPersonEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createEbOrganisationProcessor =
                (tabInfo, api) =>
                    new TrEbOrganisationEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createEbPersonProcessor =
                (tabInfo, api) =>
                    new TrEbPersonEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            createEbProjectProcessor =
                (tabInfo, api) =>
                    new TrEbProjectEventProcessor(
                        tabInfo, api, Dao.HierarchyType.Project);
            // The source repository processor is the one factory here whose type has no Tr prefix,
            // and it takes only the table entry and data layer.
            createSourceRepositoryProcessor =
                (tabInfo, api) =>
                    new SourceRepositoryEventProcessor(tabInfo, api);
            // Like the project factory, the project AD factory omits the hierarchy type.
            createProjectAdProcessor =
                (tabInfo, api) =>
                    new TrProjectAdEventProcessor(tabInfo, api);
            // This is the last of the four two-argument factories; with it all nineteen fields are
            // set once the static constructor returns.
            createProjectOwnerProcessor =
                (tabInfo, api) =>
                    new TrProjectOwnerEventProcessor(tabInfo, api);
        }

        #endregion
    }
}
