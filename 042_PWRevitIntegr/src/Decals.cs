/*
 * Finds the decal elements among a Revit document's external file references and resolves the
 * stored reference path of a decal by its name. GetSavedDecalPathByName looks up the DS document
 * by its ID, walks the list from GetDecals, turns the matching element into a numeric ID with
 * RevitLinks.GetElementID, and asks the DS document for reference info. The references waiting to
 * be added are checked first, and the saved references are the fallback.
 */
namespace PWRevitIntegr
{
  using System.Collections.Generic;
  using Autodesk.Revit.DB;
  using ExternalFileReferenceType = Autodesk.Revit.DB.ExternalFileReferenceType;

  using DS;

  /// <summary>
  /// Work with decals
  /// </summary>
  public partial class Decals
  {
    /// <summary>
    /// Returns an empty string when the DS document is not found, no decal has the name, the
    /// element ID is 0, or neither reference set yields a path.
    /// </summary>
    public static string GetSavedDecalPathByName(Document pRevitDoc, string sDecalName, string sODMAID)
    {
      string sDecalPath = "";
      DsDocument dsDoc = DocStorage.Instance.GetDocumentByID(sODMAID);
      if (null != dsDoc)
      {
        foreach (Element elem in GetDecals(pRevitDoc))
        {
          // The comparison is case-sensitive, and only the first decal with an equal name is
          // examined.
          if (0 == string.Compare(elem.Name, sDecalName))
          {
            ulong ElementID = RevitLinks.GetElementID(elem);
            if (0 != ElementID)
            {
              // A reference that is still waiting to be added takes priority over the saved one.
              RefInfo refInfo = dsDoc.GetRefInfoFromLocalRefSetToAdd(ElementID);
              if (null != refInfo)
              {
                sDecalPath = refInfo.ReferencePath;
              }

              /* Empty string can be valid path for decals as they can be link through memory. So do additional invalidation */
              if (string.IsNullOrEmpty(sDecalPath))
              {
                if (DocType.LocalFile == dsDoc.DocType)
                {
                  // For a local file, saved references are read from its central file instead.
                  dsDoc = dsDoc.CentralFile;
                }

                refInfo = dsDoc.GetSavedRefInfo(ElementID);
                if (null != refInfo)
                {
                  sDecalPath = refInfo.ReferencePath;
                }
              }
            }

            // Stops after the first name match, even when its ID was 0 and no path was found.
            break;
          }
        }
      }

      return sDecalPath;
    }

    public static List<Element> GetDecals(Document pDoc)
    {
      List<Element> DecalElems = new List<Element>();

      /* Skip API call for old versions */
      if (!IsDecalsSupported)
      {
        return DecalElems;
      }

      // Every external file reference is read, and only those of decal type are kept.
      ICollection<ElementId> ExternalRefs = ExternalFileUtils.GetAllExternalFileReferences(pDoc);
      foreach (ElementId elId in ExternalRefs)
      {
        ExternalFileReference ExtFileRef = ExternalFileUtils.GetExternalFileReference(pDoc, elId);
        if (ExternalFileReferenceType.Decal == ExtFileRef.ExternalFileReferenceType)
        {
          DecalElems.Add(pDoc.GetElement(elId));
        }
      }

      return DecalElems;
    }

    public static bool IsDecalExist(Document pDoc)
    {
      return (GetDecals(pDoc).Count > 0);
    }

    /// <summary>
    /// Const value for base templateName symbol
    /// </summary>
    private static readonly string DecalSymbolName = "Decal";

    /// <summary>
    /// Check is decals supported by Revit API
    /// </summary>
    private static System.ValueType m_bIsDecalsSupported = null;
  }
}
