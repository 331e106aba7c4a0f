using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Security;

namespace ObbeRix
{
    [SerializableAttribute]
    public class AAAException : Exception
    {
        [NonSerialized]
        private int     m_errorCode;

        public  static int UNKNOWN_ERROR_CODE = -1;

        public int Errorcode
        {
            get { return m_errorCode;}
        }

        public AAAException(int errorCode, string message, Exception innerException)
            : base(message, innerException)
        {
            m_errorCode = errorCode;           
        }

        public AAAException(int errorCode, string message)
            : base(message)
        {
            m_errorCode = errorCode;
        }

        public AAAException()
        {
            m_errorCode = UNKNOWN_ERROR_CODE;
        }
    }

    public class DmDbUtil
    {
        protected static WelriLia.VTolerantResourceManager s_resmgr = null;
    }

    public class DMSchemaManager
    {
        /// <summary>
        /// To see if AAAControl is SS1 or not
        /// </summary>
        /// <returns></returns>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool IsSS1()
        {
            return Module1.isSS1Server();
        }

        public bool EnableConversion
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get{ return Module1.enableConversion; }
        }
    }

    /// <summary>
    /// Raw interface to DM Db
    /// </summary>
    public partial class DMDatabase
    {
        [SecurityCritical]
        unsafe void* m_hDatasource;

        internal unsafe static void* SqlSelectDataBufferWithThrow(char* lpcstrcSql, _AABINDREQ_stc* pColumnBind)
        {
            return Module1.aaApi_SqlSelectDataBuffer(lpcstrcSql, pColumnBind);
        }

        public unsafe DMDatabase()
        {
            m_hDatasource = null;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool Init()
        {
            void* ds = Module1.aaApi_GetActiveDatasource();

            m_hDatasource = ds; 
            return (null != ds) ? true : false;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool IsSchemaValid()
        {
            return (0 == CheckSchema()) ? true : false;
        }

        /// <summary>
        /// Gets last error and throws exception
        /// </summary>
        public static unsafe void ThrowAAAException()
        {
            char*   pMsg          = Module1.aaApi_GetLastErrorMessage();
            char*   pDetail           = Module1.aaApi_GetLastErrorDetail();
            int     errorId       = Module1.aaApi_GetLastErrorId();

            string  message = "";

            if ((IntPtr)pMsg != IntPtr.Zero)
            {
                message = new String(pMsg);
            }

            if ((IntPtr)pDetail != IntPtr.Zero)
            {
                if (message.Length > 0)
                {
                    message += "\r\n\r\n";
                }
                message += new String(pDetail);
            }

            if (0 == message.Length)
            {
                message = "Unknown error occured.";
            }

            throw new AAAException(errorId, message);
        }

        /// <summary>
        /// Splits a long string into a collection of strings.
        /// 
        /// Each string is prepended and appended with an underscore ('_') sign that 
        /// confirms last line of text is reached.
        /// </summary>
        /// <param name="data">Data to split</param>
        /// <param name="pageLen">Maximum string length including underscore chars</param>
        /// <returns></returns>
        public static System.Collections.ArrayList    SplitClobLines(string data, int pageLen)
        {
            System.Collections.ArrayList    list = new System.Collections.ArrayList();

            if (null == data || 0 == data.Length) return list;
            string underLine = "_";

            //
            //  substract underline char length!
            //
            int     max = (pageLen - (2 * underLine.Length));
            int     pos = 0;
            int     len;

            if (max < data.Length) len = max;
            else len = data.Length;

            string     line = data.Substring(0, len);

            while (null != line && 0 != line.Length)
            {
                if ((pos + len) < data.Length)
                    line = line + underLine;

                list.Add(line);

                pos += len;
                if (max > (data.Length - pos))
                    len = (data.Length - pos);
                else
                    len = max;

                if (0 >= len)
                    break;
                line = underLine + data.Substring(pos, len);
                if (null == line)
                    break;
            }

            return list; 
        }

        public static string MakeSetClause(int[] ids)
        {
            if (null != ids)
            {
                int     i;
                string  lst;
                int     n = ids.Length;

                if (0 != n)
                {
                    lst = "";

                    string  sep = ",";
                    i = 0;
                    if (0 < n)
                    {
                        do
                        {
                            if (0 != i)
                                lst += sep;
                            lst += Convert.ToString(ids[i]);
                
                            ++i;
                        }
                        while (i < ids.Length);
                    }

                    return lst;
                }
            }

            return null;
        }


        public DesignMapItem[] SelectDesignMapsForProject(string projectGuid, string type)
        {
            if (null == projectGuid)
            {
                return null;
            }

            string[] projectGuids = new string[1];
            projectGuids.SetValue(projectGuid, 0);

            return SelectDesignMapsForProjectArray(projectGuids, type);
        }

        /// <summary>
        /// Get the set of related nodes and connected links which satisfy the closure type and
        /// are connected by at most <paramref name="depth"/> links.
        /// </summary>
        /// <param name="nodes">The start node IDs</param>
        /// <param name="depth">
        /// The depth of connection. 1 only returns direct links, -1 returns all connected links.
        /// </param>
        /// <returns>The set of related nodes and the connecting links</returns>
        public DesignMapItem GetAffectingNodes(int[] nodes, int depth)
        {
            return GetRelatedNodes(nodes, depth, null, ClosureType.Affecting);
        }

        /// <summary>
        /// Get the set of related nodes and connected links which satisfy the closure type and
        /// are connected by at most <paramref name="depth"/> links.
        /// </summary>
        /// <param name="nodes">The start node IDs</param>
        /// <param name="depth">
        /// The depth of connection. 1 only returns direct links, -1 returns all connected links.
        /// </param>
        /// <returns>The set of related nodes and the connecting links</returns>
        public DesignMapItem GetNodesAffectedBy(int[] nodes, int depth)
        {
            return GetRelatedNodes(nodes, depth, null, ClosureType.AffectedBy);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool ValidateDeleteMaps(string[] mapsIds)
        {
            return ValidateDeleteMaps(MapGuidsToIds(mapsIds));
        }

        /// <summary>
        /// Delete the specified legacy object.
        /// </summary>
        /// <param name="item"></param>
        public void DeleteLegacyObject(LegacyObjectItem item)
        {
            if (null != item)
                DeleteLegacyObject(item.ID);
        }

    }

}
