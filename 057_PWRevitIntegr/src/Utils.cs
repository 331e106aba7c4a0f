/*
 * Helpers that find Revit documents and classify them for the plugin. A document is identified by
 * a native pointer that GetDocumentID reads through reflection. Most lookups compare that pointer
 * with DocStorage's AppID or with RevitPlugin's current-document ID, and GetCurrentDocument
 * underlies the "active" helpers. CheckSavePossibility decides whether a save can go ahead or must
 * become Save As. AppWindow supplies the host window as an owner for message boxes.
 * NotificationMsgBox is a lazily created instance that holds a message-box delegate.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Text;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using System.Runtime.InteropServices;
using DS;

namespace PWRevitIntegr
{
    public partial class Utils
    {
        #region IniAPI
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        static extern bool WritePrivateProfileStringW(string lpAppName, string lpKeyName, string lpString, string lpFileName);
        #endregion

        /// <summary>
        /// Returns IntPtr.Zero when there is no current document or its path differs from the
        /// expected one. The comparison ignores case, so "C:\P\A.rvt" matches "c:\p\a.RVT".
        /// </summary>
        internal static IntPtr GetActiveDocumentID(string sExpectedFilePath)
        {
            Document pRevitDoc = Utils.GetCurrentDocument();
            if (null == pRevitDoc)
                return IntPtr.Zero;
            if (String.Compare(pRevitDoc.PathName.ToLower(), sExpectedFilePath.ToLower()) != 0)
                return IntPtr.Zero;
            return Utils.GetDocumentID(Utils.GetCurrentDocument());
        }

        internal static IntPtr GetActiveDocumentID()
        {
            return Utils.GetDocumentID(Utils.GetCurrentDocument());
        }

        static internal bool IsFamilyDocument()
        {
            Document pDoc = Utils.GetCurrentDocument();
            if (null == pDoc)
                return false;
            return pDoc.IsFamilyDocument;
        }

        /// <summary>
        /// Compares the path's extension, ignoring case, with the four extension constants in
        /// order. A null or empty path, or an extension that matches none of them, gives Unknown.
        /// </summary>
        static internal DocType GetDocumentTypeByPath(string sPath)
        {
            if (!String.IsNullOrEmpty(sPath))
            {
                string sFileExtension = Path.GetExtension(sPath);
                if (String.Compare(sFileExtension.ToLower(), Constants.ProjectTemplateFileExtension.ToLower()) == 0)
                    return DocType.ProjTemplate;
                else if (String.Compare(sFileExtension.ToLower(), Constants.ProjectFileExtension.ToLower()) == 0)
                    return DocType.Project;
                else if (String.Compare(sFileExtension.ToLower(), Constants.FamilyFileExtension.ToLower()) == 0)
                    return DocType.Family;
                else if (String.Compare(sFileExtension.ToLower(), Constants.FamilyTemplateFileExtension.ToLower()) == 0)
                    return DocType.FamilyTemplate;
            }
            return DocType.Unknown;
        }

        /// <summary>
        /// A family document returns Family before its path is examined. A saved document is
        /// classified by its extension, and an unsaved one is reported as Project.
        /// </summary>
        internal static DocType GetActiveDocumentType()
        {
            Document pActiveDoc = Utils.GetCurrentDocument();
            if (null == pActiveDoc)
                return DocType.Unknown;
            Document pActiveFamilyDoc = Utils.GetCurrentDocument();
            if (null != pActiveFamilyDoc && pActiveFamilyDoc.IsFamilyDocument)
                return DocType.Family;
            if (!String.IsNullOrEmpty(pActiveDoc.PathName))
                return GetDocumentTypeByPath(pActiveDoc.PathName);
            else
                return DocType.Project;//new project or family document
        }

        /// <summary>
        /// MarshalAs I1 returns the bool as a single byte to native callers. The result is true
        /// only for a local copy whose central model path, compared case-insensitively through
        /// ToUpper, equals the given path.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal static bool IsCentralFileCopy(Document pDoc, string sCentralFilePath)
        {
            //if a workshared document is opened on another PC, than
            //ModelPathUtils.ConvertModelPathToUserVisiblePath returns path in centrals file format.
            if (IsLocalCopy(pDoc))
                if (ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() == sCentralFilePath.ToUpper())
                    return true;
            return false;
        }

        /// <summary>
        /// A workshared document counts as a local copy when its own path differs from its central
        /// model path; a document that is not workshared gives false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal static bool IsLocalCopy(Document pDoc)
        {
            if (pDoc.IsWorkshared)
                if (ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() != pDoc.PathName.ToUpper())
                        return true;
            return false;
        }

        /// <summary>
        /// The opposite test to IsLocalCopy: the document is workshared and its own path equals its
        /// central path. A document that is not workshared also gives false here.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal static bool IsCentralFile(Document pDoc)
        {
            if (pDoc.IsWorkshared)
                if (ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() == pDoc.PathName.ToUpper())
                    return true;
            return false;
        }

        internal static DsDocument GetActiveDsDocument()
        {
            IntPtr active_app_ptr = Utils.GetDocumentID(Utils.GetCurrentDocument());
            if (IntPtr.Zero != active_app_ptr)
                return DocStorage.Instance.GetDocumentByAppID(active_app_ptr);
            return null;
        }

        /// <summary>
        /// Calls the non-public instance method getMFCDoc through reflection. The method returns a
        /// boxed System.Reflection.Pointer, which Pointer.Unbox turns into an IntPtr. The result is
        /// IntPtr.Zero when there is no application, the document is null or the call returns null.
        /// This pointer is the key that DocStorage uses for AppID lookups.
        /// </summary>
        internal unsafe static IntPtr GetDocumentID(Document pDoc)
        {
            if (null != RevitPlugin.Instance.GetApplication() && null != pDoc)
            {
                Object pMFCDoc = pDoc.GetType().InvokeMember("getMFCDoc", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.InvokeMethod, null, pDoc, null);
                if (null != pMFCDoc)
                    return (IntPtr)System.Reflection.Pointer.Unbox(pMFCDoc);
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Walks the open documents in order and returns the first whose ID equals doc.AppID. It
        /// returns null when the set is empty or the iterator runs out without a match.
        /// </summary>
        internal static Document GetDocumentByDsDocument(DsDocument doc)
        {
            DocumentSetIterator docIterator = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
            if (docIterator.MoveNext())
            {
                while (doc.AppID != Utils.GetDocumentID((Document)docIterator.Current))
                {
                    if (!docIterator.MoveNext())
                        return null;
                }
                return (Document)docIterator.Current;
            }
            return null;
        }

        /// <summary>
        /// Does the same linear search as GetDocumentByDsDocument, but any exception during the
        /// walk is swallowed. The result is then whatever was found before the failure, which is
        /// usually null.
        /// </summary>
        internal static Document GetDocumentByAppID(IntPtr AppID)
        {
            DocumentSetIterator docIterator;
            Document pRevitDoc = null, pCurDoc;
            try
            {
                docIterator = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
                while (docIterator.MoveNext())
                {
                    pCurDoc = (Document)(docIterator.Current);
                    IntPtr docID = Utils.GetDocumentID(pCurDoc);
                    if (AppID == docID)
                    {
                        pRevitDoc = pCurDoc;
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }
            return pRevitDoc;
        }

        /// <summary>
        /// When the plugin has a current-document ID set, only that ID is looked up, and the result
        /// is null if no open document has it. Otherwise the document of the active UI document is
        /// used, and exceptions leave the result null.
        /// </summary>
        internal static Document GetCurrentDocument()
        {
            Document pActiveDoc = null;
            if (RevitPlugin.Instance.CurDocAppID != IntPtr.Zero)
                pActiveDoc = Utils.GetDocumentByAppID(RevitPlugin.Instance.CurDocAppID);
            else
            {
                try
                {
                    if (null != RevitPlugin.Instance.GetUIApplication().ActiveUIDocument)
                        pActiveDoc = RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Document;
                }
                catch (Exception)
                {
                }
            }
            return pActiveDoc;
        }

        /// <summary>
        /// Only the file-name part of each saved path is compared, ignoring case, and unsaved
        /// documents are skipped. With "a.rvt", both "C:\x\A.RVT" and "D:\y\a.rvt" match, and the
        /// first in iteration order is returned.
        /// </summary>
        internal static Document GetDocumentByFileName(string sFileName)
        {
            DocumentSetIterator docIterator;
            string sTitle;
            Document pRevitDoc = null, pCurDoc;

            docIterator = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
            if (docIterator.MoveNext())
            {
                do
                {
                    pCurDoc = (Document)(docIterator.Current);
                    sTitle = pCurDoc.PathName;
                    if (!String.IsNullOrEmpty(sTitle))
                    {
                        if (Path.GetFileName(sTitle).ToLower() == sFileName.ToLower())
                        {
                            pRevitDoc = pCurDoc;
                            break;
                        }
                    }
                }
                while (docIterator.MoveNext());
            }
            return pRevitDoc;
        }
        
        internal static DsDocument GetDsDocumentByDocument(Document pRevitDoc)
        {
            IntPtr appID = Utils.GetDocumentID(pRevitDoc);
            return DocStorage.Instance.GetDocumentByAppID(appID);
        }

        internal static string RevitUserName
        {
            get
            {
                return RevitPlugin.Instance.GetApplication().Username;
            }
        }

        /// <summary>
        /// Without a current document, or for a document that is not workshared, every element is
        /// treated as owned. Otherwise the worksharing checkout status decides.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal static bool IsElementOwnedByCurrentUser(Element pElm)
        {
            Document pRevitDoc = Utils.GetCurrentDocument();
            if (null == pRevitDoc)
                return true;
            if (!pRevitDoc.IsWorkshared)
                return true;
            return (CheckoutStatus.OwnedByCurrentUser == WorksharingUtils.GetCheckoutStatus(pRevitDoc, pElm.Id));
        }

        /// <summary>
        /// Returns false only after it has shown the error box. Every path that does not end in a
        /// plain true sets *bRunSaveAs before returning true: an unsaved document, a read-only DS
        /// document, a missing file or a read-only file attribute.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal unsafe static bool CheckSavePossibility(bool* bRunSaveAs)
        {
            *bRunSaveAs = false;
            Document pRevitDoc = Utils.GetCurrentDocument();
            if (null == pRevitDoc)
                return true;

            DsDocument pActiveDsDoc = Utils.GetActiveDsDocument();
            if (!String.IsNullOrEmpty(pRevitDoc.PathName))
            {
                if ((null == pActiveDsDoc || !pActiveDsDoc.IsReadOnly))
                {
                    if (File.Exists(pRevitDoc.PathName))
                    {
                        if (!File.Exists(pRevitDoc.PathName) || 0 == (File.GetAttributes(pRevitDoc.PathName) & System.IO.FileAttributes.ReadOnly))
                        {
                            // The name-length and permission checks apply only to a workshared
                            // document that has a DS record whose type is neither WSLE nor WSL.
                            if (null != pActiveDsDoc && (DocType.WSLE != pActiveDsDoc.DocType && DocType.WSL != pActiveDsDoc.DocType) && pRevitDoc.IsWorkshared)
                            {
                                string strMsg;
                                bool bShowMsg = true;
                                strMsg = "";
                                long lBadFileNameLength = 0;
                                // A name that is too long makes the length the message and clears
                                // bShowMsg, so the early return below is skipped even when the
                                // permission check passes. If both checks fail, the permission
                                // error replaces the length message.
                                if (!DocStorage.Instance.CheckWorksharedFileNameLength(pRevitDoc.PathName, ref lBadFileNameLength))
                                {
                                    strMsg = String.Format(LocalizedStrings.WorksharedFileNameTooLong, lBadFileNameLength);
                                    bShowMsg = false;
                                }
                                if (!pActiveDsDoc.CheckPermissionFilesCreationPossibility(pRevitDoc.PathName))
                                    strMsg = LocalizedStrings.PermissionFilesCreateError;
                                else if (bShowMsg)
                                    return true;
                                System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), String.Format(LocalizedStrings.CFCreateError, strMsg), LocalizedStrings.GeneralDlgTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                                return false;
                            }
                            return true;
                        }
                    }
                }
            }
            *bRunSaveAs = true;
            return true;
        }

        /// <summary>
        /// A decal reference is supported only when Decals.IsDecalsSupported is set. DWF markup,
        /// CAD and Revit links are always supported, and every other reference type is not.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I1)]
        internal static bool IsLinkTypeSupported(ExternalFileReferenceType linkType)
        {
            bool bRes = false;
            switch (linkType)
            {
                case ExternalFileReferenceType.Decal:
                    if (Decals.IsDecalsSupported)
                        bRes = true;
                    break;
                case ExternalFileReferenceType.DWFMarkup:
                case ExternalFileReferenceType.CADLink:
                case ExternalFileReferenceType.RevitLink:
                    bRes = true;
                    break;
            }
            return bRes;
        }

        internal static PathType GetReferencePathType(ExternalFileReference pEFR)
        {
            if (ExternalFileReferenceType.DWFMarkup == pEFR.ExternalFileReferenceType)
                return PathType.Relative;//markup does not support path type api
            return pEFR.PathType;
        }
    }

    /// <summary>
    /// Supplies the host's main window as an IWin32Window, so that message boxes can use it as
    /// their owner.
    /// </summary>
    public class AppWindow : IWin32Window
    {
        [DllImport("user32.dll")]
        static extern int IsWindow(IntPtr hWnd);

        IntPtr m_Handle;
        /// <summary>
        /// The handle is resolved lazily. A stored handle that IsWindow no longer accepts is reset
        /// and returned as IntPtr.Zero, and the next read queries the process's main window again.
        /// </summary>
        public virtual IntPtr Handle
        {
            get
            {
                if (IntPtr.Zero == m_Handle)
                {
                    try
                    {
                        IntPtr hMainWnd = Process.GetCurrentProcess().MainWindowHandle;
                        m_Handle = hMainWnd;
                    }
                    catch (Exception)
                    {
                        m_Handle = IntPtr.Zero;
                    }
                }
                else if (0 == IsWindow(m_Handle))
                {
                    //app window not valid anymore
                    m_Handle = IntPtr.Zero;
                }
                return m_Handle;
            }
        }

        public AppWindow()
        {
            try
            {
                IntPtr hMainWnd = Process.GetCurrentProcess().MainWindowHandle;
                m_Handle = hMainWnd;
            }
            catch (Exception)
            {
                m_Handle = IntPtr.Zero;
            }
        }

        //The host's main window where the process names none (Mono names no main window of a process)
        public AppWindow(IntPtr hMainWnd)
            : this()
        {
            if (IntPtr.Zero == m_Handle)
                m_Handle = hMainWnd;
        }
    }

    public partial class NotificationMsgBox : Control
    {
        private delegate void ShowMsgBoxDelegate(string sText,
                                                 string sTitle,
                                                 MessageBoxIcon eIcon);

        /// <summary>
        /// These static fields are filled together on the first read of Instance and are shared by
        /// every caller.
        /// </summary>
        private static ShowMsgBoxDelegate m_pShowMsgBoxDelegate = null;
        private static object[] m_arrArgs = null;
        private static NotificationMsgBox m_pInstance = null;

        /// <summary>
        /// Creates the instance on the first read, binds the delegate to that instance's ShowMsgBox
        /// and allocates a three-slot argument array that matches the delegate's three parameters.
        /// </summary>
        public static NotificationMsgBox Instance
        {
            get
            {
                if (null == m_pInstance)
                {
                    m_pInstance = new NotificationMsgBox();

                    m_pShowMsgBoxDelegate = new ShowMsgBoxDelegate(m_pInstance.ShowMsgBox);
                    m_arrArgs = new Object[3];
                }

                return m_pInstance;
            }
        }
    }
}
