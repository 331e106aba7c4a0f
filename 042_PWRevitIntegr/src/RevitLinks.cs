namespace PWRevitIntegr
{
  using System;

  using Autodesk.Revit.DB;
  using DS;

  /// <summary>
  /// Class to work with ElementIDs of the Revit Links.
  /// </summary>
  public class RevitLinks
  {
    /// <summary>
    /// Gets the unique identifier for the revit element which represents a Link, Decal, etc.
    /// </summary>
    /// <param name="pElem">The Revit element</param>
    /// <returns>The unique ElementID for the specified element.</returns>
    public static ulong GetElementID(Element pElem)
    {
      ulong elid = 0;

      if (!string.IsNullOrEmpty(pElem.UniqueId) && 40 <= pElem.UniqueId.Length)
      {
        string guid = pElem.UniqueId.Replace("-", "");

        ulong JustHandle = System.Convert.ToUInt64(guid.Substring(0, 16), 16);
        ulong SeedValue = System.Convert.ToUInt64(guid.Substring(16, 16), 16);
        elid = System.Convert.ToUInt64(guid.Substring(32), 16) ^ SeedValue ^ JustHandle;
      }

      return elid;
    }

    /// <summary>
    /// Get real link path. It is need to remove special extension from link path during attachment process.
    /// </summary>
    /// <param name="sLinkPath">patch to the link path</param>
    /// <param name="sLinkName">Name of link file</param>
    /// <returns>Path to the file</returns>
    public static string GetLinkPath(string sLinkPath, string sLinkName)
    {
      if (!string.IsNullOrEmpty(sLinkPath) && !string.IsNullOrEmpty(sLinkName))
      {
        string sLinkPathLower = sLinkPath.ToLower();
        if (!sLinkPathLower.EndsWith(Constants.IFCExtension + Constants.ProjectFileExtension) &&
          !sLinkPathLower.EndsWith(Constants.IFCZipExtension + Constants.ProjectFileExtension) &&
          !sLinkPathLower.EndsWith(Constants.IFCXMLExtension + Constants.ProjectFileExtension))
        {
          return sLinkPath;
        }

        string sLinkNameLower = sLinkName.ToLower();
        if (!sLinkNameLower.EndsWith(Constants.IFCExtension) &&
          !sLinkNameLower.EndsWith(Constants.IFCZipExtension) &&
          !sLinkNameLower.EndsWith(Constants.IFCXMLExtension))
        {
          return sLinkPath;
        }

        /* Remove suffix only for ifc-files because links for Revit documents looks like: *.rvt.pwproj thanks to DMS SDK returns files appended with suffix */
        return sLinkPath.Remove(sLinkPathLower.LastIndexOf(Constants.ProjectFileExtension), Constants.ProjectFileExtension.Length);
      }

      return sLinkPath;
    }
  }
}
