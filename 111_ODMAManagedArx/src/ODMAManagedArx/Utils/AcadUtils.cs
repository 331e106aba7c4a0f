/*
 * Helpers for AutoCAD documents. They check whether a drawing is open, and whether only read-only,
 * before opening it from a local path or from ProjectWise through the DMSFILEOPEN command. Other
 * helpers enumerate typed database objects in a transaction and read the unmanaged document
 * pointer by reflection. OverrideTaskDialogResult temporarily forces the stored result of a
 * hideable task dialog. It keeps the previous value in the static _oldDlgResultId, so each
 * override must be followed by its restore before the next override. SelectFileDlg runs the native
 * ODMA selection dialog and returns the chosen path.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using System.Collections;
using static ODMAManagedArx.odmaClient;
using System.IO.Ports;
using Autodesk.Internal.Windows;
using System.ComponentModel.Design;
using ODMAManagedArx.MgdUtils;
using System.Security.Cryptography.X509Certificates;
using Autodesk.AutoCAD.Windows;
using System.Runtime.Remoting.Activation;
using Autodesk.Windows;
using System.Text;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Utils
{
    public static partial class AcadUtils
    {
        /// <summary>
        /// -1 means the dialog had no entry before the override; the value is shared by all dialog
        /// ids.
        /// </summary>
        static int _oldDlgResultId = 0;
        public static bool IsOpened(string drawingPath)
        {
            System.Collections.IEnumerator docEnumerator = AcApp.DocumentManager.GetEnumerator();
            while (docEnumerator.MoveNext())
            {
                Autodesk.AutoCAD.ApplicationServices.Document doc = docEnumerator.Current as Autodesk.AutoCAD.ApplicationServices.Document;
                // Compares the whole Database.Filename ordinally and case-insensitively, so the
                // same file reached by a different path string is not matched.
                if (string.Compare(doc.Database.Filename, drawingPath, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Stops at the first read-write match and returns false, so any read-write copy gives
        /// false; no match also gives false.
        /// </summary>
        public static bool IsOpenedAsReadOnly(string drawingPath)
        {
            bool isReadOnly = false;
            foreach (Autodesk.AutoCAD.ApplicationServices.Document doc in AcApp.DocumentManager)
            {
                if (String.Equals(doc.Database.Filename, drawingPath, StringComparison.OrdinalIgnoreCase))
                {
                    isReadOnly = doc.IsReadOnly;
                    if (!doc.IsReadOnly)
                        break; //This would not allow us to have one doc opened as read only, and another as rw
                }
            }
            return isReadOnly;
        }

        public static bool OpenFromLocal(string drawingPath, bool bReadOnly)
        {
            if (!File.Exists(drawingPath))
                return false;

            //second condition - we cannot open a drawing which is open in another session as read-write again.
            if (IsOpened(drawingPath) && !IsOpenedAsReadOnly(drawingPath))
                return false;

            Autodesk.AutoCAD.ApplicationServices.DocumentCollectionExtension.Open(AcApp.DocumentManager, drawingPath, bReadOnly);
            return true;
        }

        /// <summary>
        /// Only for paths with a ProjectWise moniker that are not already open; the document is
        /// looked up by file name in its folder.
        /// </summary>
        public static bool OpenFromProjectwise(string drawingPath)
        {
            if (string.IsNullOrEmpty(ODMAManagedArx.MgdUtils.PwPathUtils.GetMoniker(drawingPath)))
                return false;

            if (IsOpened(drawingPath))
                return false;

            int hFolder = SheetSetProcessor.GetDirectoryIdFromPath(drawingPath);
            // Zero means the folder id for the path could not be resolved.
            if (hFolder == 0)
                return false;

            StringBuilder sb = new StringBuilder(255);


            odmaClient.NativeMethods.odmaFindDocumentInFolder(hFolder, Path.GetFileName(drawingPath), sb);
            // An empty buffer after the lookup means the document was not found in the folder.
            if (sb.Length > 0)
            {
                // The command is queued on the active document and runs later, so true means it
                // was sent, not that the drawing is open.
                AcApp.DocumentManager.MdiActiveDocument.SendStringToExecute($"DMSFILEOPEN {sb}\n", false, true, true);
                return true;
            }
            return false;
        }

        static Dictionary<Type, RXClass> typeToClass = new Dictionary<Type, RXClass>();

        /// <summary>
        /// Yields lazily, so the transaction must stay open while enumerating; ids for which
        /// GetObject&lt;T&gt; returns null are skipped.
        /// </summary>
        public static IEnumerable<T> GetObjects<T>(
            this IEnumerable enumerable, Transaction transaction, OpenMode mode = OpenMode.ForRead)
            where T : DBObject
        {
            foreach (ObjectId id in enumerable)
            {
                T obj = transaction.GetObject<T>(id, mode);
                if (obj != null)
                    yield return obj;
            }
        }

        /// <summary>
        /// Get document ID (COM pointer of the AcapDocument object
        /// </summary>
        /// <param name="document"></param>
        /// <returns></returns>
        internal static IntPtr GetDocumentID(Autodesk.AutoCAD.ApplicationServices.Document document)
        {
            // Stays IntPtr.Zero when the document is null or the field holds null.
            IntPtr hWnd = IntPtr.Zero;

            if (null != document)
            {
                // the unmanaged object pointer of the document is held in the private m_imp field
                object o = document.GetType().BaseType.InvokeMember("m_imp", System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.GetField, null, document, null);
                if (null != o)
                {
                    hWnd = (IntPtr)o;
                }
            }
            return hWnd;
        }

        /// <summary>
        /// If the stored result is 6 and 1 is forced, 6 is saved and later written back on restore.
        /// If there was no entry, -1 is saved, a temporary entry is added, and restore removes it.
        /// </summary>
        public static void OverrideTaskDialogResult(string dialogId, int newDlgResultId, bool restore = false)
        {
            HideableDialogSettingsDictionary dlgs = TaskDialog.HideableDialogSettingsDictionary;

            if (!restore)
            {
                _oldDlgResultId = -1; //Indicates that there was no entry in the dictionary previously.
                if (dlgs.ContainsKey(dialogId))
                {
                    _oldDlgResultId = dlgs[dialogId].Result;
                    dlgs[dialogId].Result = newDlgResultId;
                }
                else
                {
                    HideableDialogSettings hidingDlg = new HideableDialogSettings();
                    hidingDlg.Id = dialogId;
                    hidingDlg.Result = newDlgResultId;
                    dlgs.Add(hidingDlg);
                }
            }
            else
            {
                // If the entry was removed in the meantime, restore does nothing.
                if (dlgs.ContainsKey(dialogId))
                {
                    if (0 > _oldDlgResultId)
                    {
                        //Previously there was no entry, remove the temporary entry
                        dlgs.Remove(dialogId);
                    }
                    else
                    {
                        //Previously there was a different setting, restore it
                        dlgs[dialogId].Result = _oldDlgResultId;
                    }
                }
            }
            return;
        }

        #region Open file dialog (ODMAEngine fake proxy)
        /// <summary>
        /// On success the selected path is registered under the fixed document handle 3, then that
        /// handle is closed at once, so only the path in filePath is kept.
        /// </summary>
        internal static odmaClient.ErrorCodes SelectFileDlg(ref StringBuilder filePath, string dlgFilter)
        {
            DocumentOpenMode Mode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly;
            DocumentType docType = odmaClient.DocumentType.DOCUMENTTYPE_Default;
            odmaClient.ErrorCodes rv = odmaClient.ErrorCodes.ODMACL_Fail;
            rv = (odmaClient.ErrorCodes)odmaClient.NativeMethods.documentSelectAndOpen(filePath, 255, ref Mode, docType, null, dlgFilter);
            if (rv == odmaClient.ErrorCodes.ODMACL_Success)
            {
                odmaClient.NativeMethods.currentDocumentSetID(new IntPtr(3), filePath.ToString());
                odmaClient.NativeMethods.documentClose((IntPtr)3);
                return rv;
            }

            return rv;
        }
        #endregion Open file dialog (ODMAEngine fake proxy)

    }
}
