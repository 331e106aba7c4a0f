/*
 * Declares reading and removing captured revision rows for a hooked table: Select returns at most
 * maxRows captures of one object type under a context GUID and database time zone, and DeleteRow
 * removes one row by id.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface IRevisionCaptureDao
    {
        List<RevisionCapture> Select(IScopedConnection connection, HookedTable table, string objectType,
            uint maxRows, Guid uniqueContext, TimeZoneInfo dbTimeZone);

        void DeleteRow(IScopedConnection connection, HookedTable table, ulong recordRowId);
    }
}
