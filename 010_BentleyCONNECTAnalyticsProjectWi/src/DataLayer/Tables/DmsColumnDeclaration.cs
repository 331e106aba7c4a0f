using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    public enum OrderingDirection
    {
        Ascending = 1,
        Descending,
    }

    public enum IdType
    {
        /// <summary>
        /// Just an integer.
        /// </summary>
        Int32 = 1,

        /// <summary>
        /// A 16 byte GUID that SPOT generates and uses to on-open and before-save validate
        /// the object (class row and/or class table).
        /// </summary>
        Guid,

        /// <summary>
        /// Date Time format that doesn't work well because of internal representation fails
        /// equality compare with itself after some round trips.
        /// </summary>
        DateTime,

        /// <summary>
        /// The 16 byte Bentley OLE implementation's GUID.  Best for inter-implementation translation.
        /// </summary>
        NativeGuid,
    }

    [Flags]
    public enum RequiredTriggers
    {
        None = 0,
        OnInsert = 0x1,
        OnUpdate = 0x2,
        OnDelete = 0x4,
        Regular = 0x7,
    }

    /// <summary>
    /// Stored procedures associated with the Database:Table:Trigger:StoredProc chain
    /// must be deployed and undeployed at specific moments - only for specific event types,
    /// only for specific objects, only at specific trigger time.  So in addition to specifing
    /// what stored procedures are needed for a table (for setting up the triggers and for invoking
    /// the trigger statements), need to specify what conditions to deploy or undeploy.
    /// 
    /// SnapshotFromId has to be deployed regardless of the provider type or whether its event type
    /// is insert or update.  This actually retrieves the row from id and insert it to the DMS capture
    /// table.
    /// 
    /// Enqueue has to be deployed when it only deals with insert or update.
    /// 
    /// SnapshotAndEnqueue combines both.
    /// </summary>
    [Flags]
    public enum StoredProcedureType
    {
        None = 0,
        SnapshotFromId = 1,
        Enqueue = 2,
        SnapshotAndEnqueue = 0x3,
    }
}
