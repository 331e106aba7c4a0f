using System;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
  /// <summary>
  /// Utility class representing a set of methods and properties that gets ID from
  /// Revit Document.
  /// </summary>
  public class RevitLinks
  {
    /// <summary>
    /// Retrieves element ULONG id from unique id
    /// Every Revit objects has "UniqueID" that is always different for every object-copy and persistent
    /// (it always stays the same; the UniqueID is generated on object creation)
    /// </summary>
    /// <param name="pElem">Element</param>
    /// <returns>Element's id; 0 in case of error</returns>
    public static ulong GetElementID(Element pElem)
    {
      ulong UniqueID = 0;
      if ((!string.IsNullOrEmpty(pElem.UniqueId)) && (pElem.UniqueId.Length >= 40))
      {
        // parse the hex number string
        string numtxt = pElem.UniqueId.Replace("-", "");			// remove all '-' characters
        UInt64 t1 = System.Convert.ToUInt64(numtxt.Substring(0, 16), 16);
        UInt64 t2 = System.Convert.ToUInt64(numtxt.Substring(16, 16), 16);
        UInt64 t3 = System.Convert.ToUInt64(numtxt.Substring(32), 16);
        UniqueID = t3 ^ t2 ^ t1;
      }

      return UniqueID;
    }
  }
}
