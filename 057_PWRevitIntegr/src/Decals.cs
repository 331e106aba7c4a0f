/*
 * Finds decal elements in a Revit document through its external file references, and maps a
 * decal's name to a stored reference path. GetDecals keeps only the references whose type is
 * Decal, and returns an empty list when IsDecalsSupported is false. IsDecalExist and
 * GetSavedDecalPathByName both build on that list. The path lookup turns the matched element into
 * a numeric id with RevitLinks.GetElementID, then asks the matching DS document for reference
 * info.
 */
using System;
using System.Collections.Generic;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;

using DS;
using PwdiProject;

namespace PWRevitIntegr
{
    public partial class Decals
    {
        #region Constants

        private static readonly string DecalSymbolName = "Decal";

        #endregion

        #region Members

        private static System.ValueType m_bIsDecalsSupported = null;

        #endregion

        #region Methods ...

        /// <summary>
        /// Returns "" when no decal has this name, the derived id is 0, no DS document matches, or
        /// no reference info yields a path.
        /// </summary>
        public static string GetSavedDecalPathByName(Document pRevitDoc, string sDecalName, string sODMAID)
        {
            DsDocument pDsDoc = null;
            string sPath = "";
            ulong ulElemID = 0;
            RefInfo pRefInfo = null;

            foreach (Element pElem in GetDecals(pRevitDoc))
            {
                // Only the first decal with a matching name is used, and the break below ends the
                // search even if no path was found for it.
                if (pElem.Name == sDecalName)
                {
                    ulElemID = RevitLinks.GetElementID(pElem);
                    if (0 != ulElemID)
                    {
                        pDsDoc = Utils.GetDsDocumentByDocument(pRevitDoc);
                        if (null != pDsDoc)
                        {
                            // A reference waiting in the local set to add takes priority over the
                            // saved one.
                            pRefInfo = pDsDoc.GetRefInfoFromLocalRefSetToAdd(ulElemID);

                            if (null != pRefInfo)
                            {
                                sPath = pRefInfo.ReferencePath;
                            }

                            if (string.IsNullOrEmpty(sPath))
                            {
                                // For a local copy, the saved reference is read from its central
                                // file instead.
                                if (pDsDoc.DocType == DS.DocType.LocalCopy)
                                {
                                    pDsDoc = pDsDoc.CentralFile;
                                }

                                pRefInfo = pDsDoc.GetSavedRefInfo(ulElemID);
                                if (null != pRefInfo)
                                {
                                    sPath = pRefInfo.ReferencePath;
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
            List<Element> pDecals = new List<Element>();
            if (!IsDecalsSupported)
            {
                return pDecals;
            }

            ExternalFileReference pExtRef = null;

            // Each external reference is fetched by id. It is kept only when its type is Decal,
            // and the element itself is collected rather than the reference object.
            foreach (ElementId pEid in ExternalFileUtils.GetAllExternalFileReferences(pDoc))
            {
                pExtRef = ExternalFileUtils.GetExternalFileReference(pDoc, pEid);
                if (ExternalFileReferenceType.Decal == pExtRef.ExternalFileReferenceType)
                {
                    pDecals.Add(pDoc.GetElement(pEid));
                }
            }

            return pDecals;
        }

        public static bool IsDecalExist(Document pDoc)
        {
            // Builds the full decal list just to test its count, so it returns false whenever
            // GetDecals returns an empty list.
            return GetDecals(pDoc).Count > 0 ? true : false;
        }

        #endregion
    }
}
