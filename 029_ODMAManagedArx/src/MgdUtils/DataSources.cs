/*
 * Maps local paths to document-management monikers and back, and uses them to tell whether a
 * drawing is managed and to open it through a queued DMSFILEOPEN command. GetMoniker is the only
 * method that queries the document manager and fills both caches, and GetVisualPath,
 * IsProjectWisePath and OpenFromProjectwise all go through it. GetPathFromKnownMoniker can reverse
 * only monikers that GetMoniker has already stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Collections;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using sessionFileMgr;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;

namespace ODMAManagedArx.MgdUtils
{
    public static class PwPathUtils
    {
        internal static Dictionary<string, string> pathsToMonikers = new Dictionary<string, string>();
        internal static Dictionary<string, string> monikersToPaths = new Dictionary<string, string>();


        const string versionConst = "?version=";

        /// <summary>
        /// Returns "" before touching the cache when the path has no folder id or nobody is logged
        /// in. A cached empty moniker counts as a miss, so that path is queried again next time.
        /// </summary>
        internal static string GetMoniker(string path)
        {

            if (SheetSetProcessor.GetDirectoryIdFromPath(path) == 0)
                return "";

            if (!odmaClient.isLoggedIn())
                return "";

            string moniker;
            if (pathsToMonikers.TryGetValue(path, out moniker) && !String.IsNullOrEmpty(moniker))
                return moniker;

            // The result is cached in both directions even when it is empty.
            moniker = SheetSetProcessor.GetFileDMSLocation(path);
            pathsToMonikers[path] = moniker;
            monikersToPaths[moniker] = path;
            return moniker;
        }

        /// <summary>
        /// Strings without the "pw:\" prefix pass through unchanged, and a prefixed moniker that
        /// GetMoniker never stored yields "".
        /// </summary>
        internal static string GetPathFromKnownMoniker(string moniker)
        {
            if (!moniker.StartsWith("pw:\\"))
                return moniker;
            string path;
            if (monikersToPaths.TryGetValue(moniker, out path) && !String.IsNullOrEmpty(path))
                return path;
            return "";
        }




        internal static string GetVisualPath(string path)
        {

            string moniker = GetMoniker(path);
            if (String.IsNullOrEmpty(moniker))
                return path;
            return moniker;
        }
        
        /// <summary>
        /// The plain path comes back if there is no folder id, if the ODMA id can't be read, or if
        /// odmaFolderGetInfo returns nonzero.
        /// </summary>
        internal static string GetVisualDirPath(string path)
        {
            string dirPath = path + "\\";
            int folderId = SheetSetProcessor.GetDirectoryIdFromPath(dirPath);
            StringBuilder sb = new StringBuilder(255);
            if (folderId != 0 && odmaClient.odmaGetFolderODMAID(folderId, sb, sb.Capacity))
            {
                StringBuilder monifer = new StringBuilder(255);

                // The buffer is seeded with this text before the call, and its contents are
                // returned only when the call returns 0.
                monifer.Append("ODM_PW_MONIKER");

                if (0 == odmaClient.odmaFolderGetInfo(sb.ToString(), 5, monifer, 255))
                {
                    return monifer.ToString();
                }
            }
            return path;
        }

        /// <summary>
        /// The prefix is accepted without asking the document manager. Other paths go through
        /// GetMoniker, which may query and cache them.
        /// </summary>
        internal static bool IsProjectWisePath(string path)
        {
            if (path == null)
                return false;
            if (path.StartsWith("pw:\\"))
                return true;

            //check with the DM
            return !String.IsNullOrEmpty(GetMoniker(path));
        }

        /// <summary>
        /// Takes everything after the first "?version=", so "a.dwg?version=3" gives "3". Without
        /// the marker it returns "".
        /// </summary>
        internal static string VersionFromMoniker(string moniker)
        {
            int idx = moniker.IndexOf(versionConst);

            if (-1 != idx)
                return moniker.Substring(idx + versionConst.Length);

            return "";
        }
    }
}

namespace ODMAManagedArx.Utils
{
    public static partial class AcadUtils
    {
        static Dictionary<Type, RXClass> typeToClass =
            new Dictionary<Type, RXClass>();

        /// <summary>
        /// Returns true once the command is queued, not once the drawing is open. It returns false
        /// for an unmanaged path, for a path that exactly equals an open database's Filename, for a
        /// path with no folder id, or when the folder search leaves the id empty.
        /// </summary>
        public static bool OpenFromProjectwise(string drawingPath)
        {
            string moniker = MgdUtils.PwPathUtils.GetMoniker(drawingPath);
            if (String.IsNullOrEmpty(moniker))
                return false;


            foreach (var docAttached in Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)
            {
                Document doc = docAttached as Document;
                if (doc.Database.Filename == drawingPath)
                    return false;
            }

            int matchingDmsFolderFh = SheetSetProcessor.GetDirectoryIdFromPath(drawingPath);
            if (matchingDmsFolderFh == 0)
                return false;

            StringBuilder id = new StringBuilder(255);
            odmaClient.odmaFindDocumentInFolder(matchingDmsFolderFh, drawingPath, id);

            if (id.Length > 0)
            {
                // The arguments are activate false, wrapUpInactiveDoc true and echoCommand true,
                // and the trailing newline submits the command.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute(
                    String.Format("DMSFILEOPEN {0}\n", id),
                    false,
                    true,
                    true);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Runs lazily, so nothing is opened until the result is enumerated, and the transaction is
        /// used at that time. Each element is cast to ObjectId, and nulls from GetObject&lt;T&gt;
        /// are skipped.
        /// </summary>
        public static IEnumerable<T> GetObjects<T>(
            this IEnumerable enumerable,
            Transaction transaction,
            OpenMode mode = OpenMode.ForRead)
            where T : DBObject
        {
            foreach (ObjectId id in enumerable)
            {
                T obj = GetObject<T>(transaction, id, mode);
                if (obj != null)
                    yield return obj;
            }
        }
    }
}
