using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
  /// <summary>
  /// Contains functions for working with decals
  /// </summary>
  public class Decals
  {
    #region Public static methods

    /// <summary>
    /// Gets path from DS doc for selected image
    /// </summary>
    public static string GetSavedDecalPathByName(Autodesk.Revit.DB.Document pRevitDoc, string sDecalName, string sODMAID)
    {
      DS.DsDocument dsDoc;
      string sResult = "";

      // find source element by its name
      foreach (Element element in Decals.GetDecals(pRevitDoc))
      {
        if (element.Name == sDecalName)
        {
          // get elements unique id as ULONG
          ulong UniqueID = RevitLinks.GetElementID(element);
          if (0 != UniqueID)
          {
            // get file path from unique id

            dsDoc = Utils.GetDsDocumentByDocument(pRevitDoc);
            if (null != dsDoc)
            {
              // find ref info in local refset (there should be updated info about image row)
              DS.RefInfo refinfo = dsDoc.GetRefInfoFromLocalRefSetToAdd(UniqueID);
              if (null != refinfo)
              {
                // get file path
                sResult = refinfo.ReferencePath;
              }

              if (string.IsNullOrEmpty(sResult))
              {
                // unique id not found in the local refset

                // in case of local use central dsdoc
                if (DS.DocType.Local == dsDoc.DocType)
                {
                  dsDoc = dsDoc.CentralFile;
                }
                // find ref info in the refset (there should be updated info about image row)
                DS.RefInfo refinfo1 = dsDoc.GetSavedRefInfo(UniqueID);
                if (null != refinfo1)
                {
                  // get file path
                  sResult = refinfo1.ReferencePath;
                }
              }
            }
          }

          break;
        }
      }

      return sResult;
    }

    /// <summary>
    /// Gets decals in external references in specified Revit document
    /// </summary>
    /// <param name="pDoc">Revit document</param>
    /// <returns>List of decals</returns>
    public static List<Element> GetDecals(Autodesk.Revit.DB.Document pDoc)
    {
      List<Element> decalElems = new List<Element>();
      // check if document supports decals
      if (false == IsDecalsSupported)
      {
        return decalElems;
      }

      // get external file references
      ICollection<ElementId> collector = ExternalFileUtils.GetAllExternalFileReferences(pDoc);

      // go through file references
      foreach (ElementId elementID in collector)
      {
        ExternalFileReference reference = ExternalFileUtils.GetExternalFileReference(pDoc, elementID);

        // get reference type
        if (ExternalFileReferenceType.Decal == reference.ExternalFileReferenceType)
        {
          // decal

          decalElems.Add(pDoc.GetElement(elementID));
        }
      }

      return decalElems;
    }

    /// <summary>
    /// Checks whether decals exist in specified Revit document
    /// </summary>
    /// <param name="pDoc">Revit document</param>
    /// <returns>Existence state</returns>
    public static bool IsDecalExist(Autodesk.Revit.DB.Document pDoc)
    {
      return (GetDecals(pDoc).Count > 0 ? true : false);
    }
      #endregion

    #region Public static members
    private static bool? m_bIsDecalsSupported = null;
    #endregion

    #region Constants

    /// <summary>
    /// Name of Decal symbol
    /// </summary>
    private static readonly string DecalSymbolName = "Decal";

    #endregion
  }
}
