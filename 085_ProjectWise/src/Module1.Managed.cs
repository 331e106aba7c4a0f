using System;
using ProjectWise;

/// <summary>
/// The managed helpers of the decompiled Module1 (Module1.cs stays out of the build with its native run-time code)
/// that the API classes call: the DMS client functions come from NativeMethods.
/// </summary>
internal class Module1 : NativeMethods
{
    internal static bool HasNoIntId(ProjectId o)
    {
        return !o.HasIntIdValue;
    }

    /// <summary>A column of a table as a criteria value ("table.column").</summary>
    internal static string QualifiedColumn(string table, string column)
    {
        return table + "." + column;
    }

    /// <summary>The documents of a project, filtered by file name, name, description and version (null: any).</summary>
    internal static unsafe void* SelectDocumentDataBufferByStrings(ProjectId parent, string docFileName, string docName,
        string docDesc, string docVersion)
    {
        Guid project = parent.PersistentId;
        fixed (char* f = docFileName, n = docName, d = docDesc, v = docVersion)
        {
            return aaApi_GUIDSelectDocumentDataBufferByNameProp(&project, f, n, d, v);
        }
    }

    /// <summary>A native GUID as a managed Guid.</summary>
    internal static unsafe Guid GuidAt(Guid* guid)
    {
        return UnsafeHelpers.ToGuid(guid);
    }
}
