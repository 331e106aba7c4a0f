/*
 * Helpers for Revit links and referenced elements. GetElementID folds an element's UniqueId into a
 * single 64-bit number, and GetLinkPath strips the project extension from link paths that point to
 * IFC-style files.
 */
using System;
using System.Collections.Generic;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using DS;
using PwdiProject;

namespace PWRevitIntegr
{
    public class RevitLinks
    {
        /// <summary>
        /// Returns 0 when UniqueId is empty or shorter than 40 characters. Otherwise it removes
        /// hyphens and XORs three hex fields: characters 0–15, 16–31, and the rest. For example,
        /// fields 0x3, 0x5 and 0x9 give 0x9^0x5^0x3 = 0xF.
        /// </summary>
        public static ulong GetElementID(Element pElem)
        {
            ulong ulElemID = 0;

            if (string.IsNullOrEmpty(pElem.UniqueId))
                return ulElemID;

            if (pElem.UniqueId.Length < 40)
                return ulElemID;

            string sUniqueID = pElem.UniqueId.Replace("-", "");

            // Convert.ToUInt64 with base 16 throws on non-hex text or on a field too large for 64
            // bits, and nothing here catches it.
            ulong ulPart1 = Convert.ToUInt64(sUniqueID.Substring(0, 16), 16);
            ulong ulPart2 = Convert.ToUInt64(sUniqueID.Substring(16, 16), 16);

            ulElemID = Convert.ToUInt64(sUniqueID.Substring(32), 16) ^ ulPart2 ^ ulPart1;

            return ulElemID;
        }

        public static string GetLinkPath(string sLinkPath, string sLinkName)
        {
            // Null or empty inputs skip the check and are returned unchanged.
            if (!string.IsNullOrEmpty(sLinkPath) && !string.IsNullOrEmpty(sLinkName))
            {
                string sLowerPath = sLinkPath.ToLower();

                // Matching runs on lowercased text, so the Constants extensions match only if they
                // are lowercase. The name must also end with one of the IFC-style extensions.
                if (sLowerPath.EndsWith(Constants.IFCExtension + Constants.ProjectFileExtension) || sLowerPath.EndsWith(Constants.IFCZipExtension + Constants.ProjectFileExtension) || sLowerPath.EndsWith(Constants.IFCXMLExtension + Constants.ProjectFileExtension))
                {
                    string sLowerName = sLinkName.ToLower();
                    if (sLowerName.EndsWith(Constants.IFCExtension) || sLowerName.EndsWith(Constants.IFCZipExtension) || sLowerName.EndsWith(Constants.IFCXMLExtension))
                    {
                        // Removes the last occurrence of the project extension from the
                        // original-case path, keeping the IFC part.
                        return sLinkPath.Remove(sLowerPath.LastIndexOf(Constants.ProjectFileExtension), Constants.ProjectFileExtension.Length);
                    }
                }
            }

            return sLinkPath;
        }
    }
}
