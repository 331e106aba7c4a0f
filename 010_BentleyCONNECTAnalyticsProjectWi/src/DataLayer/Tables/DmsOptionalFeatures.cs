/*
 * Bit flags for optional table groups; All is TransmittalsTables | AuditTrailTables, that is 0x1 |
 * 0x2 = 0x3.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    [Flags]
    public enum DmsOptionalFeatures
    {
        None = 0,
        TransmittalsTables = 0x1,
        AuditTrailTables = 0x2,
        All = 0x3
    };
}
