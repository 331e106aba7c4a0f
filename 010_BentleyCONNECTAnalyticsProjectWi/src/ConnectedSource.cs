namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;
    using System.Threading.Tasks;
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
    using Bentley.CONNECT.Analytics.UploadClient;
    using Bentley.CONNECT.Analytics.UploadPluginCommon;

    /// <summary>
    /// This is the main plugin interfce used by the Upload Client.
    /// </summary>
    internal class ConnectedSource : IConnectedSource
    {
        #region Fields
        /// <summary>
        /// Maximum number of events to process at one time.
        /// </summary>
        private const uint EventBatchSize = 256;

        /// <summary>
        /// Connection string to the database containing the DMS event trackers.
        /// </summary>
        private readonly string m_connectionStringDms;

        /// <summary>
        /// A flag indicating whether we should process DMS Audit Trail events.
        /// </summary>
        private readonly bool m_processDmsAuditTrail;
                           
        /// <summary>
        /// Connection string to the database containing TMS (or null if no TMS).
        /// </summary>
        private readonly string m_connectionStringTms;

        /// <summary>
        /// A data layer for domain-specific DMS data access.
        /// </summary>
        private readonly IPrivateDataLayer m_dataLayerDms;

        /// <summary>
        /// A data layer for domain-specific TMS data access.
        /// </summary>
        private readonly IPrivateDataLayer m_dataLayerTms;

        /// <summary>
        /// Database type of the DMS.
        /// </summary>
        private readonly DataLayer.Dto.DatabaseType m_dmsDatabaseType;
        #endregion


        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectedSource"/> class.
        /// </summary>
        /// <param name="dmsDatabaseType">Type of the database that stores the DMS schema</param>
        /// <param name="connectionStringDms">A database connection string for the DMS schema.</param>
        /// <param name="processDmsAuditTrail">A flag indicating whether we should process DMS Audit Trail events.</param>
        /// <param name="tmsConnectionString">An optional connection string to TMS. Pass null is there is no TMS in the configuration.</param>
        public ConnectedSource(DataLayer.Dto.DatabaseType dmsDatabaseType, string connectionStringDms, bool processDmsAuditTrail, string tmsConnectionString)
        {
            if (connectionStringDms == null)
            {
                throw new ArgumentNullException("connectionStringDms");
            }

            this.m_dmsDatabaseType = dmsDatabaseType;
            this.m_connectionStringDms = connectionStringDms;
            this.m_processDmsAuditTrail = processDmsAuditTrail;
            this.m_dataLayerDms = new DefaultDmsDataLayer(dmsDatabaseType);

            this.m_connectionStringTms = tmsConnectionString;
            this.m_dataLayerTms = new DefaultTmsDataLayer();

            // Bentley SQA product id
            this.BentleyProductId = 1016;

            // Bentley SQA site id (Also known as AssetLocation)
            this.BentleySiteId = 30000000008982;
        }

        /// <summary>
        /// Gets the Bentley product id, as set up by Bentley SQA for the purpose of uniquely identifying
        /// the source of a data upload.
        /// </summary>
        /// <value>The product id.</value>
        public int BentleyProductId { get; private set; }

        /// <summary>
        /// Gets the Bentley site id, as set up by Bentley SQA for the purpose of uniquely identifying the
        /// location of the a data upload source.
        /// </summary>
        /// <value>The site identifier.</value>
        public long BentleySiteId { get; private set; }

        /// <summary>
        /// Executes a scheduled task. For ProjectWise publishing, This should process any outstanding DMS
        /// tracker events and publish any TMS changes. Upload execution will wait until this method call
        /// returns, subject to the configured timeout value.
        /// </summary>
        /// <param name="taskName">Name of the task to run. It must be "collection" for this plugin.</param>

        /// <param name="statusProvider">Project service status provider</param>
        /// <param name="taskIsComplete">Outputs false if this method should be called again immediately to complete the work.</param>
        public void RunScheduledTask(string taskName, IProjectServiceStatusProvider statusProvider, out bool taskIsComplete)
        {
            taskIsComplete = this.InvokeLoggingErrors(MethodBase.GetCurrentMethod(), () =>
            {
                if (taskName == null)
                {
                    throw new ArgumentNullException("taskName");
                }

                if (taskName != "collection")
                {
                    throw new ArgumentException("This plugin only supports 'collection' task.");
                }

                // Task 1: On/Off events and user properties        
                bool onOffDone = false;

                // Task 2: DMS records
                bool dmsDone = false;

                // Run the tasks in parallel        
                Parallel.Invoke(
                    () =>
                    {
                        bool done;

                        ConnectionSet sdms = new ConnectionSet(this.m_dataLayerDms, this.m_connectionStringDms);
                        ConnectionSet stms = this.m_connectionStringTms == null
                          ? null
                          : new ConnectionSet(this.m_dataLayerTms, this.m_connectionStringTms);
                        using (IPwConnectionSet cs = new PwConnectionSet(sdms, stms))
                        {
                            EventProcessors.DualConnectionEventProcessor.RunOnConnection(cs, this.m_processDmsAuditTrail, EventBatchSize, out done);
                        }

                        dmsDone = done;
                    },
                    () =>
                    {
                        using (ConnectionSet distrMetaSet = new ConnectionSet(this.m_dataLayerDms, this.m_connectionStringDms))
                        {
                            bool done;

                            EventProcessors.StatusInspectionProcessor.RunOnConnection(
                                distrMetaSet.DataLayer,
                                distrMetaSet.Tray1.Connection,
                                statusProvider,
                                out done);
                            onOffDone = done;
                        }
                    });

                // Report 'done' if both subtasks were done.
                return dmsDone && onOffDone;
            });
        }

        /// <summary>
        /// Callback for the process items in the outgoing queue and pass them to the specified sink.
        /// </summary>
        /// <param name="recs">The enumerable to process.</param>
        /// <param name="sink">The sink to which items are transfered.</param>
        private void PushToSink(IEnumerable<DataLayer.OutgoingQueueManager.OutgoingRecord> recs, IPayloadSink sink)
        {
            var groups = recs.GroupBy(r => r.RootSubscription.SubscriptionId).ToList();

            IList<IUploadItem> content = groups
                .Where(g => g.Key != KnownFeatures.AuditTrailSubscription)
                .Select(g =>
                        {
                            Guid rootObjectGuid = g.First().RootSubscription.RootObjectGuid;
                            return new SubscriptionRecords(
                                rootObjectGuid.ToString("D"),
                                g.Key.ToString(),
                                g.Select(r => r.Record).ToList()) as IUploadItem;
                        })
                .ToList();

            IList<IAuditUploadItem> atcontent = groups
                .Where(g => g.Key == KnownFeatures.AuditTrailSubscription)
                .Select(g => new AuditTrailRecords(g.First().RootSubscription.RootObjectGuid.ToString("D"), g.Select(r => r.Record).ToList()) as IAuditUploadItem)
                .ToList();

            sink.PushItems(content, c => new UploadContainer(c, atcontent.Count > 0 ? atcontent : null));
        }

        /// <summary>
        /// A method that generates a batch of records and yield them via a sink parameter.
        /// </summary>
        /// <param name="maxCount">The maximum number of records to yield.</param>
        /// <param name="sink">A callback to invoke to hand over the records.</param>
        /// <param name="eos">Output <c>true</c> if the supply has been completely drained.</param>
        public void PopOutgoingItems(uint maxCount, IPayloadSink sink, out bool eos)
        {
            if (sink == null)
            {
                throw new ArgumentNullException("sink");
            }

            if (maxCount < 1)
            {
                throw new ArgumentException("maxCount must be greater than zero");
            }

            DataLayer.OutgoingQueueManager ogq = new DataLayer.OutgoingQueueManager(this.m_dataLayerDms);
            using (var cs = new DataLayer.Connection.ConnectionScope(this.m_dmsDatabaseType, this.m_connectionStringDms))
            {
                eos = ConnectionLoggingExtensions.InvokeLoggingErrors(this, cs.Connection, MethodBase.GetCurrentMethod(), () =>
                {
                    Action finish;
                    IList<DataLayer.OutgoingQueueManager.OutgoingRecord> recs = ogq.DequeuRevisionRecords(cs.Connection, maxCount, out finish);
                    if (recs.Count > 0)
                    {
                        this.GetLogger(MethodBase.GetCurrentMethod()).info(string.Format("[{0}] Pushing {1} DMS records to cloud", cs.Connection.GetDbName(), recs.Count));
                        this.PushToSink(recs, sink);
                        finish();

                        return false;
                    }

                    return true;
                });
            }
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Simple PW connection set
    /// </summary>
    internal class ConnectionSet : IConnectionSet
    {
        private readonly string m_connectioString;
        private DataLayer.Connection.IConnectionScope m_scope1;
        private DataLayer.Connection.IConnectionScope m_scope2;

        #region IConnectionSet properties
        public DataLayer.IPrivateDataLayer DataLayer { get; private set; }
        #endregion

        public ConnectionSet(DataLayer.IPrivateDataLayer dataLayer, string connectioString)
        {
            this.DataLayer = dataLayer;
            this.m_connectioString = connectioString;
        }


        public DataLayer.Connection.IConnectionScope Tray1
        {
            get
            {
                if (this.m_scope1 == null && this.m_connectioString != null)
                {
                    this.m_scope1 = new DataLayer.Connection.ConnectionScope(this.DataLayer.DatabaseType, this.m_connectioString);
                }

                return this.m_scope1;
            }
        }

        public DataLayer.Connection.IConnectionScope Tray2
        {
            get
            {
                if (this.m_scope2 == null && this.m_connectioString != null)
                {
                    this.m_scope2 = new DataLayer.Connection.ConnectionScope(this.DataLayer.DatabaseType, this.m_connectioString);
                }

                return this.m_scope2;
            }
        }

        public void Dispose()
        {
            using (this.m_scope1)
            {
                this.m_scope1 = null;
            }
            using (this.m_scope2)
            {
                this.m_scope2 = null;
            }
        }
    }
}
