using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// Information about a hooked table which is being tracked by the plugin.
    /// </summary>
    class HookedTableEntry
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="HookedTableEntry"/> class.
        /// </summary>
        /// <param name="tableInfo">The table information.</param>
        /// <param name="objectType">Type of the object.</param>
        /// <param name="createPhaseTwoProcessor">A function that creates a new event processor.</param>
        /// <param name="getUniqueContext">(Optional) Provide a function for getting unique context number</param>
        public HookedTableEntry(HookedTable tableInfo, string objectType, Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> createPhaseTwoProcessor, Func<Guid> getUniqueContext = null)
        {
            if (tableInfo == null)
            {
                throw new ArgumentNullException("tableInfo");
            }

            if (objectType == null)
            {
                throw new ArgumentNullException("objectType");
            }

            if (createPhaseTwoProcessor == null)
            {
                throw new ArgumentNullException("createPhaseTwoProcessor");
            }

            TableInfo = tableInfo;
            ObjectType = objectType;

            CreateObjectInventoryProcessorFn = (entry, dataLayer) => new ObjectInventoryProcessor(entry, dataLayer);
            CreatePhaseOneProcessorFn = (entry, dataLayer) => new PhaseOneEventProcessor(entry, dataLayer);
            CreatePhaseTwoProcessorFn = createPhaseTwoProcessor;
            GetUniqueContext = getUniqueContext;
        }

        public HookedTable TableInfo { get; private set; }

        public string ObjectType { get; private set; }

        /// <summary>
        /// Creates a new processor for object inventory.
        /// </summary>
        /// <param name="dataLayer">The data layer.</param>
        public IObjectInventoryProcessor CreateObjectInventoryProcessor(IPrivateDataLayer dataLayer)
        {
            return CreateObjectInventoryProcessorFn(this, dataLayer);
        }

        /// <summary>
        /// Creates a new phase one processor.
        /// </summary>
        /// <param name="dataLayer">The data layer.</param>
        public IPhaseOneEventProcessor CreatePhaseOneProcessor(IPrivateDataLayer dataLayer)
        {
            return CreatePhaseOneProcessorFn(this, dataLayer);
        }

        public Func<HookedTableEntry, IPrivateDataLayer, IObjectInventoryProcessor> CreateObjectInventoryProcessorFn { get; set; }
        public Func<HookedTableEntry, IPrivateDataLayer, IPhaseOneEventProcessor> CreatePhaseOneProcessorFn { get; set; }

        /// <summary>
        /// Function that creates a new phase two processor.
        /// </summary>
        private Func<HookedTableEntry, IPrivateDataLayer, IPhaseTwoEventProcessor> CreatePhaseTwoProcessorFn { get; set; }

        /// <summary>
        /// Creates a new processor for phase two.
        /// </summary>
        /// <param name="dataLayer">The data layer.</param>
        /// <returns>The event processor.</returns>
        public IPhaseTwoEventProcessor CreatePhaseTwoProcessor(IPrivateDataLayer dataLayer)
        {
            return CreatePhaseTwoProcessorFn(this, dataLayer);
        }

        /// <summary>
        /// Gets a function to get unique context guid.
        /// </summary>
        /// <value>Unique context guid per job.</value>
        public Func<Guid> GetUniqueContext { get; private set; }
    }
}
