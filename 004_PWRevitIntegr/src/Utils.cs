/*
 * Static helpers that tie Revit documents to plugin records. GetDocumentID turns a Document into a
 * native pointer ID, and that ID is the key for finding open Revit documents, DsDocument records
 * in DocStorage, and types in a static ID-to-DocumentType registry. Most queries start from
 * GetCurrentDocument, which prefers the plugin's CurDocAppID over Revit's active UI document.
 * Other helpers classify documents by extension and worksharing state, swap the library paths out
 * and back, check element ownership, decide whether a save can proceed or needs SaveAs, and filter
 * external link types.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.DB;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace PWRevitIntegr
{   
    public class Utils
    {
    #region INI file operation
        [DllImport("kernel32.dll", EntryPoint = "GetPrivateProfileString", CharSet = CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string lpAppName,
            string lpKeyName, string lpDefault,
            StringBuilder lpReturnedString, int nSize,
            string lpFileName);

        [DllImport("kernel32.dll", EntryPoint = "WritePrivateProfileStringW", CharSet = CharSet.Unicode)]
        private static extern bool WritePrivateProfileStringW(string lpAppName,
            string lpKeyName, string lpString, string lpFileName);
    #endregion

        /// <summary>
        /// Library paths saved by SetLibraryLocation so that RestoreLibraryLocation can put them
        /// back; null until SetLibraryLocation runs with a non-empty path.
        /// </summary>
        private static System.Collections.Generic.IDictionary<string, string> m_pLibraryLocation = null;
        /// <summary>
        /// Registry keyed by GetDocumentID values, created on the first RegisterDocumentType call;
        /// GetActiveDocumentType reads it to recognise project templates.
        /// </summary>
        private static System.Collections.Generic.IDictionary<System.IntPtr, Autodesk.Revit.DB.DocumentType> m_sDocumentTypes = null;

        internal static void RegisterDocumentType(IntPtr docId,
								Autodesk.Revit.DB.DocumentType type)
        {
	        if ( null == m_sDocumentTypes ) {
                m_sDocumentTypes = new System.Collections.Generic.Dictionary<System.IntPtr,Autodesk.Revit.DB.DocumentType>();
            }

            // Registering an ID a second time replaces its type instead of throwing on the
            // duplicate key.
            if ( m_sDocumentTypes.ContainsKey(docId) ) {
                m_sDocumentTypes[docId] = type;
	        } else {
                m_sDocumentTypes.Add(docId, type);
            }
        }

        internal static void UnRegisterDocumentType(IntPtr docId)
        {
            // Does nothing before any registration or for an unknown ID.
            if ( null != m_sDocumentTypes && m_sDocumentTypes.ContainsKey(docId) ) {
                m_sDocumentTypes.Remove(docId);
            }
        }
#region Revit documents processing
		/// <summary>
		/// Returns the current document's ID only when its path equals the expected path, ignoring
		/// case; otherwise returns zero. Example: current document C:\P\A.rvt with expected
		/// c:\p\a.RVT gives its ID, and an unsaved document with an empty path against a non-empty
		/// expected path gives zero.
		/// </summary>
		internal static IntPtr GetActiveDocumentID(string sExpectedFilePath)
		{
			Document pDoc = GetCurrentDocument();
			
			// Check if file path fits
			if ( null == pDoc ) {
				return IntPtr.Zero;
			}

			if ( pDoc.PathName.ToLower() != sExpectedFilePath.ToLower() ) {
				return IntPtr.Zero;
			}

            return GetDocumentID(GetCurrentDocument());
		}

        internal static IntPtr GetActiveDocumentID()
        {
            return GetDocumentID(GetCurrentDocument());
        }

        /// <summary>
        /// Returns true if the active document
        /// is a family document. If there is no
        /// active document, returns false.
        /// </summary>
        internal static bool IsFamilyDocument()
        {
            Document doc = GetCurrentDocument();
            if (null == doc)
            {
                return false;
            }

            return doc.IsFamilyDocument;
        }

        /// <summary>
        /// Compares the extension case-insensitively against the Constants extensions, in the order
        /// project template, project, family, family template. A null or empty path, or any other
        /// extension, gives eUndefined. Example: "C:\x\Door.RFA" matches only if
        /// FamilyFileExtension equals ".rfa" ignoring case.
        /// </summary>
        internal static DocumentStorage.DocType GetDocumentTypeByPath(string sPath)
        {
            if (false == String.IsNullOrEmpty(sPath))
            {
                string sExt = Path.GetExtension(sPath);
                if (sExt.ToLower() == Constants.ProjectTemplateFileExtension.ToLower())
                {
                    return DocumentStorage.DocType.eProjectTemplate;
                }
                
                if ( sExt.ToLower() == Constants.ProjectFileExtension.ToLower() ) {
                    return DocumentStorage.DocType.eNormalProject;
                }
                
                if (sExt.ToLower() == Constants.FamilyFileExtension.ToLower() )
                {
                    return DocumentStorage.DocType.eFamily;
                }

                if (sExt.ToLower() == Constants.FamilyTemplateFileExtension.ToLower())
                {
                    return DocumentStorage.DocType.eFamilyTemplate;
                }
            }

            return DocumentStorage.DocType.eUndefined;
        }

		/// <summary>
		/// Checks run in this order: a family document gives eFamily; an ID registered as
		/// DocumentType.Template gives eProjectTemplate; a document with a saved path gives the
		/// type of its extension, which can be eUndefined; anything else, including no current
		/// document or an unsaved project, gives eNormalProject.
		/// </summary>
		internal static DocumentStorage.DocType GetActiveDocumentType()
		{
            Document pDoc = GetCurrentDocument();

			// Check if we deal with family editor
            if (null != pDoc && pDoc.IsFamilyDocument)
			{
				return DocumentStorage.DocType.eFamily;
			}

            // We can also deal with project template
            IntPtr id = GetDocumentID(pDoc);

            // Template file type has been recognized and it's the type processed
            if (null != m_sDocumentTypes && m_sDocumentTypes.ContainsKey(id) && DocumentType.Template == m_sDocumentTypes[id])
            {
                return DocumentStorage.DocType.eProjectTemplate;
            }

			// We deal with project or family file
			if ( null != pDoc && false == String.IsNullOrEmpty(pDoc.PathName) ) {
                return GetDocumentTypeByPath(pDoc.PathName);
			}

			// Normal project
			return DocumentStorage.DocType.eNormalProject;
		}

        /// <summary>
        /// True only for a workshared document whose central model path, converted to a
        /// user-visible path, differs from its own path and equals sCentralFilePath, all compared
        /// case-insensitively. In other words, it is a local copy of that particular central file.
        /// </summary>
        internal static bool IsCentralFileCopy(Document pDoc, string sCentralFilePath)
		{
            if (pDoc.IsWorkshared && ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() != pDoc.PathName.ToUpper() && ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() == sCentralFilePath.ToUpper())
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Local copy means workshared with a central path different from the document's own path.
		/// IsCentralFile is the opposite case among workshared documents, and a document that is
		/// not workshared is neither.
		/// </summary>
		internal static bool IsLocalCopy(Document pDoc)
		{
            if (pDoc.IsWorkshared && ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() != pDoc.PathName.ToUpper() )
			{
				return true;
			}

			return false;
		}

		internal static bool IsCentralFile(Document pDoc)
		{
            if (pDoc.IsWorkshared && ModelPathUtils.ConvertModelPathToUserVisiblePath(pDoc.GetWorksharingCentralModelPath()).ToUpper() == pDoc.PathName.ToUpper())
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// A zero ID, from no current document or from getMFCDoc returning null, gives null without
		/// querying DocStorage.
		/// </summary>
		internal static DocumentStorage.DsDocument GetActiveDsDocument()
		{
			IntPtr id = GetDocumentID(GetCurrentDocument());

			if ( IntPtr.Zero != id )
			{
				return DocumentStorage.DocStorage.Instance.GetDocumentByAppID(id);
			}

			return null;
		}

        /// <summary>
        /// Invokes the non-public instance method getMFCDoc through reflection and unboxes the
        /// returned System.Reflection.Pointer into an IntPtr. This value is the ID that the lookups
        /// in this class compare. Returns zero for a null document, when the plugin has no
        /// Application, or when the call returns null.
        /// </summary>
        internal static unsafe IntPtr GetDocumentID(Document pDoc)
        {
            if (pDoc != null && RevitPlugin.Instance.GetApplication() != null)
            {
                System.Object idPointer = pDoc.GetType().InvokeMember("getMFCDoc", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.InvokeMethod, null, pDoc, null);
                if (idPointer != null)
                {
                    return (IntPtr)System.Reflection.Pointer.Unbox(idPointer);
                }
            }

            return IntPtr.Zero;
        }

		internal static Document GetDocumentByDsDocument(DocumentStorage.DsDocument doc)
		{
            // Scans every open document and computes each one's ID; the first match is returned,
            // and null means no open document carries doc.AppID.
            DocumentSetIterator it = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
            while ( it.MoveNext() )
            {
                IntPtr AppID = GetDocumentID((Document)it.Current);
				if ( doc.AppID == AppID )
				{
					return (Document)it.Current;
				}
			}
	
			// We didn't find it
			return null;
		}

		internal static Document GetDocumentByAppID(IntPtr AppID)
		{
			Document RetDoc = null;
			
            // Any exception during the scan is swallowed, so the caller gets null just as for an
            // ID that matches no open document.
            try
            {
                DocumentSetIterator It = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
			    while ( It.MoveNext() )
				{
                    IntPtr DocID = GetDocumentID((Document)It.Current);
					if ( AppID == DocID )
					{
						RetDoc = (Document)It.Current;
						break;
					}
				}
			}
            catch (System.Exception)
            {
            }
			
			return RetDoc;
		}

		internal static Document GetCurrentDocument()
		{
			Document pDoc = null;
			// A set CurDocAppID takes precedence. If it matches no open document, the result is
			// null rather than a fallback to the active UI document.
			if ( RevitPlugin.Instance.CurDocAppID != IntPtr.Zero )
			{
				pDoc = GetDocumentByAppID(RevitPlugin.Instance.CurDocAppID);
			}
			else if ( null != RevitPlugin.Instance.GetUIApplication().ActiveUIDocument )
			{
				pDoc = RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Document;
			}
			return pDoc;
		}

		/// <summary>
		/// Compares only the file name, ignoring the directory and case; unsaved documents with
		/// empty paths are skipped, and the first match in iteration order wins. Example: "b.rvt"
		/// finds a document stored at D:\x\B.RVT.
		/// </summary>
		internal static Document GetDocumentByFileName(string sFileName)
		{
			Document RetDoc = null;
			
			DocumentSetIterator It = RevitPlugin.Instance.GetApplication().Documents.ForwardIterator();
			while ( It.MoveNext() )
			{
				string sPath = ((Document)It.Current).PathName;
				if ( false == string.IsNullOrEmpty(sPath) )
				{
					if ( Path.GetFileName(sPath).ToLower() == sFileName.ToLower() )
					{
						RetDoc = (Document)It.Current;
						break;
					}
				}
			}
			
			return RetDoc;
		}
        
		/// <summary>
		/// Unlike GetActiveDsDocument, a zero ID is passed through to DocStorage unchanged.
		/// </summary>
		internal static DocumentStorage.DsDocument GetDsDocumentByDocument(Document pRevitDoc)
		{
			IntPtr AppID = GetDocumentID(pRevitDoc);
			
			return DocumentStorage.DocStorage.Instance.GetDocumentByAppID(AppID);
		}
#endregion
		/// <summary>
		/// Saves the current library paths, then replaces them all with a single entry with an
		/// empty name whose value is the directory of sNewLibraryPath. Example:
		/// C:\Lib\Doors\door.rfa sets the location to C:\Lib\Doors. A null or empty argument
		/// changes nothing. A second call before restoring saves the replacement set, so a later
		/// restore returns to that set.
		/// </summary>
		internal static void SetLibraryLocation(string sNewLibraryPath)
		{
			if ( false == String.IsNullOrEmpty(sNewLibraryPath) )
			{
				string sLocationPath = System.IO.Path.GetDirectoryName(sNewLibraryPath);

				m_pLibraryLocation = RevitPlugin.Instance.GetApplication().GetLibraryPaths();

				System.Collections.Generic.IDictionary<string, string> NewLibLocation = new System.Collections.Generic.Dictionary<string, string>();
				NewLibLocation.Add("", sLocationPath);

				RevitPlugin.Instance.GetApplication().SetLibraryPaths(NewLibLocation);
			}
		}

		internal static void RestoreLibraryLocation()
		{
			// Does nothing until SetLibraryLocation has saved paths; the saved paths are kept
			// afterwards, so each further call reapplies them.
			if ( null != m_pLibraryLocation ) {
				RevitPlugin.Instance.GetApplication().SetLibraryPaths(m_pLibraryLocation);
			}
		}
        /// <summary>
        /// Read from the Application on every access; nothing is cached.
        /// </summary>
        internal static string RevitUserName
        {
            get
            {
                // Defining the user name.
                return RevitPlugin.Instance.GetApplication().Username;
            }
        }

		/// <summary>
		/// Every element counts as owned when there is no current document or it is not workshared.
		/// Otherwise only CheckoutStatus.OwnedByCurrentUser returns true, and any other status,
		/// including an element owned by nobody, returns false.
		/// </summary>
		internal static bool IsElementOwnedByCurrentUser(Element pElm)
		{
			// Get CheckoutStatus
			Document pDoc = GetCurrentDocument();
            if (null == pDoc)
			{
				return true;
			}
			
			if ( false == pDoc.IsWorkshared )
			{
				return true;
			}

            CheckoutStatus status = WorksharingUtils.GetCheckoutStatus(pDoc, pElm.Id);

            if (CheckoutStatus.OwnedByCurrentUser == status)
			{
				return true;
			}

			return false;
		}
        /// <summary>
        /// The return value says whether saving the current document may go ahead, and *bRunSaveAs
        /// says whether it must be done as SaveAs; the flag is reset to false first. With no
        /// current document the method returns true without requesting SaveAs.
        /// </summary>
        internal unsafe static bool CheckSavePossibility(bool* bRunSaveAs)
        {
            bool bWorksharedFile;
            bool bResult;
            string sErrMsg;

        #region Check document existance
            *bRunSaveAs = false;
            DocumentStorage.DsDocument pDsDoc;
            Document pRevitDoc = GetCurrentDocument();
            if (null == pRevitDoc)
            {
                return true;
            }

            IntPtr id = GetDocumentID(GetCurrentDocument());

            if (IntPtr.Zero != id)
            {
                pDsDoc = DocumentStorage.DocStorage.Instance.GetDocumentByAppID(id);
            }
            else
            {
                pDsDoc = null;
            }
        #endregion

            // An unsaved document with an empty path skips every check and falls through to the
            // SaveAs request at the end.
            if (false == String.IsNullOrEmpty(pRevitDoc.PathName))
            {
                // If document is read only - call 'SaveAs'
                if ( null == pDsDoc || false == pDsDoc.IsReadOnly)
                {
                    // A missing file counts as writable here. An existing file with the ReadOnly
                    // attribute, like a read-only DsDocument, drops to the SaveAs request at the
                    // end.
                    if (File.Exists(pRevitDoc.PathName) == false || ((File.GetAttributes(pRevitDoc.PathName)) & FileAttributes.ReadOnly) != FileAttributes.ReadOnly)
                    {
                    #region Check if user possess enough rights to save in this directory
                        // If document is updated family and not overwrite existing flag is set
                        // we won't use general approach - just return TRUE, because it will
                        // disable permission files feature
                        if ( null != pDsDoc && DocumentStorage.DocType.eCurrentLibFamily != pDsDoc.DocType && DocumentStorage.DocType.eUpdatedNotToOverwriteFamily != pDsDoc.DocType )
                        {
                            if (pRevitDoc.IsWorkshared)
                            {
                                bWorksharedFile = true;
                                sErrMsg = "";

                            #region Check file name length
                                long nSizeLeft = 0;
                                // nSizeLeft comes back from the check and fills the
                                // WorksharedFileNameTooLong message. A failure clears
                                // bWorksharedFile, so the permission check below can no longer
                                // return true.
                                bResult = DocumentStorage.DocStorage.Instance.CheckWorksharedFileNameLength(pRevitDoc.PathName, ref nSizeLeft);
                                if (false == bResult)
                                {
                                    sErrMsg = String.Format(DocumentStorage.LocalizedStrings.WorksharedFileNameTooLong, nSizeLeft);
                                    bWorksharedFile = false;
                                }
                            #endregion

                            #region Check permission files creation possibility
                                // Runs even after a length failure. If both checks fail, this
                                // error message replaces the length message. Success returns true
                                // only when the length check also passed.
                                bResult = pDsDoc.CheckPermissionFilesCreationPossibility(pRevitDoc.PathName);
                                if (false == bResult)
                                {
                                    sErrMsg = DocumentStorage.LocalizedStrings.PermissionFilesCreateError;
                                }
                                else if (bWorksharedFile)
                                {
                                    return true;
                                }
                            #endregion

                                // Report the problem to user
                                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(),
                                                String.Format(DocumentStorage.LocalizedStrings.CFCreateError, sErrMsg),
                                                DocumentStorage.LocalizedStrings.GeneralDlgTitle,
                                                MessageBoxButtons.OK, MessageBoxIcon.Error);

                                // The save is refused after the error box, with *bRunSaveAs still
                                // false.
                                return false;
                            }
                        }

                        return true;
                    #endregion
                    }
                }
            }

            // Document not exists
            *bRunSaveAs = true;
            return true;
        }

        /// <summary>
        /// Checks whether the defined link type is supported by the version of Revit in use --
        /// depending on Revit version at the moment is turned on decals support
        /// and XREF support.
        /// </summary>
		internal static bool IsLinkTypeSupported(Autodesk.Revit.DB.ExternalFileReferenceType linkType)
        {
            // Decal support depends on Decals.IsDecalsSupported. XRef, Import and CADLink always
            // pass, and any other reference type is rejected.
            if (Autodesk.Revit.DB.ExternalFileReferenceType.Decal == linkType)
            {
                if (false == Decals.IsDecalsSupported)
                {
                    return false;
                }
            }
            else if (
                        (Autodesk.Revit.DB.ExternalFileReferenceType.XRef == linkType) ||
                        (Autodesk.Revit.DB.ExternalFileReferenceType.Import == linkType) ||
                        (Autodesk.Revit.DB.ExternalFileReferenceType.CADLink == linkType)
                    )
            {
                // These types are always supported
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns reference path type of the defined link.
        /// </summary>
        internal static Autodesk.Revit.DB.PathType GetReferencePathType(Autodesk.Revit.DB.ExternalFileReference pEFR)
        {
            // XRef links are always reported as relative, whatever path type the reference itself
            // stores; other types return their own PathType.
            if (Autodesk.Revit.DB.ExternalFileReferenceType.XRef == pEFR.ExternalFileReferenceType)
            {
                return PathType.Relative;
            }

            return pEFR.PathType;
        }
    }
}
