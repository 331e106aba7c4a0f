/*
 * Passes the data-shortcut library's remaining DMS requests straight to the provider, apart from
 * SetCacheEnabled, which only sets the caching property.
 */
using System.Collections.Generic;
using DmsApi;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// The rest of the data-shortcut library's DMS services, through the DMS provider
    /// </summary>
    public partial class CivilDmsProvider
    {
        public string GetFolderMoniker(string odmaid)
        {
            return Dms.Provider.Folder.GetMoniker(odmaid);
        }

        public string GetFileMoniker(string odmaid)
        {
            return Dms.Provider.DocumentInfo.GetMoniker(odmaid);
        }

        public void SetCacheEnabled(bool bOdmaidCacheEnabled)
        {
            EnableReferenceInformationCaching = bOdmaidCacheEnabled;
        }

        public List<string> SelectAndOpenDocuments(string title, string filter)
        {
            bool readOnly = false;
            List<string> selected;
            // Any dialog result other than OK, such as a cancel, gives an empty list instead of
            // null; the read-only choice is not used.
            if (Dms.Provider.UI.SelectDocuments(title, filter, null, false, false, ref readOnly, out selected) != DmsDialogResult.OK)
                return new List<string>();
            return selected;
        }
    }
}
