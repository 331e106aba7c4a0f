/*
 * Keeps an ordered list of hooked table entries together with a case-insensitive lookup by table
 * name, both built once in the constructor and never changed afterwards. The Dms, DmsTms, Tms and
 * DmsAuditTrail collections are created once during static initialization and shared. TmsOnDms,
 * DmsEnv and DmsProj build a new collection on each call. DmsEnv and DmsProj load their tables
 * from the database through the data layer's DynamicTableDao. The partial subclasses hold static
 * factories that create inventory and phase-two event processors bound to a table entry and the
 * private data layer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase0;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient.Spi;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// The class defines the hooked tables
    /// collection utility for use by stream service classes.
    /// </summary>
    internal class HookedTableCollection
    {
        private readonly List<HookedTableEntry> m_hookedMainTables;
        private readonly Dictionary<string, HookedTableEntry> m_byName;

        //---------------------------------------------------------

        public IEnumerable<HookedTableEntry> All
        {
            get
            {
                // Exposes the backing list itself, in the order the tables were given to the
                // constructor.
                return m_hookedMainTables;
            }
        }

        public HookedTableEntry this[string tableName]
        {
            get
            {
                // Throws KeyNotFoundException for a name that is not present; the match ignores
                // case, so "Foo" and "FOO" find the same entry.
                return m_byName[tableName];
            }
        }

        //---------------------------------------------------------

        private static readonly HookedTableCollection s_dms = new HookedTableCollectionDms();
        private static readonly HookedTableCollection s_dmsTms = new HookedTableCollectionDmsTms();
        private static readonly HookedTableCollection s_tms = new HookedTableCollectionTms();
        private static readonly HookedTableCollection s_dmsAuditTrail = new HookedTableCollectionDmsAuditTrail();

        public static HookedTableCollection Dms
        {
            get
            {
                return s_dms;
            }
        }

        public static HookedTableCollection DmsTms
        {
            get
            {
                return s_dmsTms;
            }
        }

        public static HookedTableCollection DmsAuditTrail
        {
            get
            {
                return s_dmsAuditTrail;
            }
        }

        public static HookedTableCollection Tms
        {
            get
            {
                return s_tms;
            }
        }

        /// <summary>
        /// Unlike the cached properties above, this returns a new collection on each call, built
        /// around the supplied function.
        /// </summary>
        public static HookedTableCollection TmsOnDms(Func<Guid> getUniqueContextFn)
        {
            return new HookedTableCollectionTmsOnDms(getUniqueContextFn);
        }

        /// <summary>
        /// Reads the tables from the database when the collection is constructed, so the result is
        /// a snapshot taken at that moment; dataLayer must also implement IPrivateDataLayer or the
        /// cast throws InvalidCastException.
        /// </summary>
        public static HookedTableCollection DmsEnv(IDataLayer dataLayer, IScopedConnection connection)
        {
            return new HookedTableCollectionDmsEnv(dataLayer, connection);
        }

        public static HookedTableCollection DmsProj(IDataLayer dataLayer, IScopedConnection connection)
        {
            return new HookedTableCollectionDmsProj(dataLayer, connection);
        }

        //---------------------------------------------------------

        // The table lists of the collections made by the parameterless constructors are not in this code: they start empty.
        protected HookedTableCollection()
            : this(new HookedTableEntry[0])
        {
        }

        public HookedTableCollection(IEnumerable<HookedTableEntry> tables)
        {
            // Copies the sequence, so later changes to the caller's source do not show through
            // All; a null argument makes the List constructor throw ArgumentNullException.
            m_hookedMainTables = new List<HookedTableEntry>(tables);
            // ToDictionary throws ArgumentException on duplicate table names, and because the
            // comparer ignores case, names that differ only in case count as duplicates.
            m_byName = m_hookedMainTables.ToDictionary(x => x.TableInfo.Name, x => x, StringComparer.InvariantCultureIgnoreCase);
        }
    }

    //---------------------------------------------------------

    /// <summary>
    /// The real hooked tables implementation for DMS environment tables
    /// </summary>
    internal class HookedTableCollectionDmsEnv : HookedTableCollection
    {
        /// <summary>
        /// Selects document environment tables as the dynamic table source; DmsProj below selects
        /// project types instead.
        /// </summary>
        public HookedTableCollectionDmsEnv(IDataLayer dataLayer, IScopedConnection connection)
            : base(((IPrivateDataLayer)dataLayer).DynamicTableDao.GetDynamicTables(connection, DmsDynamicTableDaoImpl.TableSourceDocumentEnvironments))
        { }
    }

    /// <summary>
    /// The real hooked tables implementation for DMS project type tables
    /// </summary>
    internal class HookedTableCollectionDmsProj : HookedTableCollection
    {
        public HookedTableCollectionDmsProj(IDataLayer dataLayer, IScopedConnection connection)
            : base(((IPrivateDataLayer)dataLayer).DynamicTableDao.GetDynamicTables(connection, DmsDynamicTableDaoImpl.TableSourceProjectTypes))
        { }
    }

    /// <summary>
    /// The real hooked tables implementation for DMS Audit Trail related tables
    /// </summary>
    internal partial class HookedTableCollectionDmsAuditTrail : HookedTableCollection
    {
        /// <summary>
        /// Makes a new AuditTrailInventoryProcessor on each call, bound to the given entry and data
        /// layer.
        /// </summary>
        private static IObjectInventoryProcessor CreateObjectInventoryProcessorFn(HookedTableEntry entry, IPrivateDataLayer dataLayer)
        {
            return new AuditTrailInventoryProcessor(entry, dataLayer);
        }

        //---------------------------------------------------------

        private static IPhaseTwoEventProcessor CreateAuditActionEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new AuditActionEventProcessor(tabInfo, api); }
    }

    /// <summary>
    /// The real hooked tables implementation for DMS tables for Transmittals.
    /// </summary>
    internal partial class HookedTableCollectionDmsTms : HookedTableCollection
    {
        /// <summary>
        /// A function to create the Project event processor
        /// </summary>
        private static IPhaseTwoEventProcessor CreateProjectEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DmsTransmittalProjectEventProcessor(tabInfo, api); }

        /// <summary>
        /// Like the other factories here, each call creates a new processor for the given table
        /// entry and data layer and shares nothing between calls.
        /// </summary>
        private static IPhaseTwoEventProcessor CreateDocumentEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DmsTransmittalDocumentEventProcessor(tabInfo, api); }

        private static IPhaseTwoEventProcessor CreateFileEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DmsTransmittalFileEventProcessor(tabInfo, api); }

        private static IPhaseTwoEventProcessor CreateTransmittalEventProcessor(HookedTableEntry tabInfo, IPrivateDataLayer api) { return new DmsTransmittalEventProcessor(tabInfo, api); }
    }
}
