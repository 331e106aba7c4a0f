using System;
using System.Runtime.InteropServices;

namespace PWUtil
{
    /// <summary>The wrapper's helpers whose bodies were native (DMS client API calls).</summary>
    public partial class PWWrapper
    {
        [DllImport("dmscli")]
        private static extern bool aaApi_GetDocumentIdsByGUIDs(int count, ref Guid guids, int[] ids);

        /// <summary>The project and document ids of the document with the given GUID.</summary>
        public static bool GetProjIDAndDocID(string in_docGuid, ref int projectID, ref int documentID)
        {
            Guid guid;
            try
            {
                guid = new Guid(in_docGuid);
            }
            catch (Exception)
            {
                return false;
            }
            int[] ids = new int[2];
            if (!aaApi_GetDocumentIdsByGUIDs(1, ref guid, ids))
                return false;
            projectID = ids[0];
            documentID = ids[1];
            return true;
        }

        /// <summary>The user's working directory setting of the DMS client.</summary>
        public static unsafe string GetWorkingDirectorySetting()
        {
            char* value = stackalloc char[1024];
            return PWUtil_Globals.aaApi_GetUserStringSetting(171, value, 1024) ? new string(value) : "";
        }
    }

    /// <summary>Block shapes of the node types the repository registers (the diagram control's shape numbers).</summary>
    internal static class KNSHAPE
    {
        public const int KNSHAPE_UP_TRIANGLE = 2;
        public const int KNSHAPE_POLYGON = 5;
        public const int KNSHAPE_PARALLELOGRAM = 6;
    }
}
