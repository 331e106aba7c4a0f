/*
 * Finds decal elements among a Revit document's external file references and looks up the stored
 * reference path for a named decal. GetSavedDecalPathByName walks the list from GetDecals and
 * turns the matching element into a numeric id with RevitLinks.GetElementID. It then asks the
 * DocStorage document for that id, first in its local references to add and then in the saved
 * references of the central file.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using DocumentStorage;

namespace PWRevitIntegr
{
    public partial class Decals
    {
        #region static

        private static readonly string DecalSymbolName = "Decal";
        private static bool? m_bIsDecalsSupported = null;

        /// <summary>
        /// Returns an empty string in any of these cases: no decal has the name, the element id is
        /// 0, the storage document is not found, or neither lookup yields a path.
        /// </summary>
        public static string GetSavedDecalPathByName(Document pRevitDoc, string sDecalName,string sODMAID)
        {
            string sPath = "";
            List<Element> enDecals = GetDecals(pRevitDoc);
            foreach (Element pDecal in enDecals)
            {
                // Only the first decal with a matching name is examined; the break below ends the
                // search even when its path stays empty.
                if (pDecal.Name == sDecalName)
                {
                    ulong lElemID = RevitLinks.GetElementID(pDecal);
                    // GetElementID returns 0 for an empty or too-short UniqueId, so such a decal
                    // gets no lookup.
                    if (0 != lElemID)
                    {
                        DsDocument pODMDoc = DocStorage.Instance.GetDsDocument(sODMAID);
                       
                        if (null != pODMDoc)
                        {

                            RefInfo pODMRefInfo = pODMDoc.GetRefInfoFromLocalRefSetToAdd(lElemID);
                            if (null != pODMRefInfo)
                            {
                                sPath = pODMRefInfo.ReferencePath;
                            }

                            // get access to central file 
                            if (string.IsNullOrEmpty(sPath))
                            {
                                // A local copy is swapped for its central file before reading
                                // saved references; other document types are searched as they are.
                                if (DocType.LocalFile == pODMDoc.DocType)
                                {
                                    pODMDoc = pODMDoc.CentralFile;
                                }

                                if (null != pODMDoc && null != pODMDoc.SavedRefInfos)
                                {
                                    pODMRefInfo = pODMDoc.GetSavedRefInfo(lElemID);
                                    if (null != pODMRefInfo)
                                    {
                                        sPath = pODMRefInfo.ReferencePath;
                                    }
                                }
                            }
                        }
                    }
                    break;
                }
            }
            return sPath;
        }

        public static List<Element> GetDecals(Document pDoc)
        {
            List<Element> lstRet = new List<Element>();
            // When decals are not supported the list is empty, so IsDecalExist gives false and
            // GetSavedDecalPathByName gives an empty string.
            if (!IsDecalsSupported)
            {
                return lstRet;
            }

            foreach (ElementId pElemId in ExternalFileUtils.GetAllExternalFileReferences(pDoc))
            {
                ExternalFileReference pExtRef = ExternalFileUtils.GetExternalFileReference(pDoc, pElemId);
                if (ExternalFileReferenceType.Decal == pExtRef.ExternalFileReferenceType)
                {
                    lstRet.Add(pDoc.GetElement(pElemId));
                }
            }
            return lstRet;
        }

        public static bool IsDecalExist(Document pDoc)
        {
            return GetDecals(pDoc).Count > 0;
        }
        #endregion
    }
}
