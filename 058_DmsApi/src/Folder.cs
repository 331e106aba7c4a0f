/*
 * Wraps a DMS folder's OdmaId and the provider it came from. Apart from OdmaId and Id, every
 * member asks the provider's folder service again on each access, so nothing is cached and new
 * Folder objects are built for parents, children and created folders. Equality and hashing use the
 * OdmaId alone and ignore the provider. NotDmsFolder has neither an id nor a provider, so only
 * OdmaId, Id, Equals, GetHashCode and IsNullOrNotDms work on it.
 */
using System.Collections.Generic;
using DmsApi.Interfaces;
using DmsApi.Storage;

namespace DmsApi
{
    /// <summary>
    /// Folder of the DMS, addressed by its OdmaId
    /// </summary>
    public class Folder
    {
        /// <summary>
        /// Folder that stands for a location outside the DMS
        /// </summary>
        public static readonly Folder NotDmsFolder = new Folder(null, null);

        /// <summary>
        /// Provider that all lookups go through; it is passed on to every Folder and DmsDocument
        /// this class creates.
        /// </summary>
        IDmsProvider DMS;

        public Folder(string odmaid, IDmsProvider provider)
        {
            OdmaId = odmaid;
            DMS = provider;
        }

        public string OdmaId { get; private set; }

        public static bool IsNullOrNotDms(Folder folder)
        {
            // Folder does not overload ==, so the NotDmsFolder test compares references; a folder
            // with an empty or null OdmaId also counts as outside the DMS, even when it has a
            // provider.
            return folder == null || folder == NotDmsFolder || string.IsNullOrEmpty(folder.OdmaId);
        }

        /// <summary>
        /// Id of the folder in the datasource
        /// </summary>
        public int Id
        {
            get
            {
                // the id ends the odmaid's path (its last part, a letter and digits), before the datasource (!C...)
                int id;
                // A null OdmaId is read as empty text, which falls through to an id of 0.
                string odmaid = OdmaId == null ? "" : OdmaId;
                int datasource = odmaid.IndexOf("!C", System.StringComparison.Ordinal);
                // Example: "x:\a\F42!Cds" is cut to "x:\a\F42", the part after the last ':', '\'
                // or '/' is "F42", and stripping the leading non-digits gives 42.
                if (datasource >= 0) odmaid = odmaid.Substring(0, datasource);
                string last = odmaid.Substring(odmaid.LastIndexOfAny(new char[] { ':', '\\', '/' }) + 1);
                while (last.Length > 0 && !char.IsDigit(last[0])) last = last.Substring(1);
                // The remainder must parse as a whole: "F4x" leaves "4x" and gives 0, and a part
                // with no digits leaves "" and also gives 0.
                return int.TryParse(last, out id) ? id : 0;
            }
        }

        public string Name { get { return DMS.Folder.GetName(OdmaId); } }

        public string Description
        {
            get
            {
                // Returns the value of the first property whose Name is exactly "description"
                // (case-sensitive), or null if there is none.
                foreach (ProjectFolderProperty prop in DMS.Folder.GetProperties(OdmaId)) if (prop.Name == "description") return prop.Value;
                return null;
            }
        }

        /// <summary>
        /// Local path of the folder in the working directory
        /// </summary>
        public string WorkdirPath { get { return System.IO.Path.Combine(DMS.WorkingDirectory, Location); } }

        public string Path { get { return DMS.Folder.GetPath(OdmaId); } }

        /// <summary>
        /// WorkdirPath combines this with the working directory; if Location is rooted,
        /// Path.Combine returns Location unchanged.
        /// </summary>
        public string Location { get { return DMS.Folder.GetLocation(OdmaId); } }

        public string Moniker { get { return DMS.Folder.GetMoniker(OdmaId); } }

        public bool IsProject { get { return DMS.Folder.IsProject(OdmaId); } }

        public Folder ParentFolder
        {
            get
            {
                string parent = DMS.Folder.GetParent(OdmaId);
                // An empty or null parent id means there is no parent, and then this returns null
                // rather than NotDmsFolder.
                return string.IsNullOrEmpty(parent) ? null : new Folder(parent, DMS);
            }
        }

        public List<Folder> Folders
        {
            get
            {
                List<Folder> result = new List<Folder>();
                // The list is rebuilt from the provider on every access, so changes made to it are
                // not kept.
                foreach (string child in DMS.Folder.GetChilds(OdmaId)) result.Add(new Folder(child, DMS));
                return result;
            }
        }

        public List<string> Files { get { return DMS.Folder.GetFiles(OdmaId); } }

        public List<DmsDocument> Documents
        {
            get
            {
                List<DmsDocument> result = new List<DmsDocument>();
                // Each file OdmaId becomes a DmsDocument that shares this folder's provider and
                // gets its working-directory path from the provider.
                foreach (string odmaid in DMS.Folder.GetFiles(OdmaId)) result.Add(new DmsDocument() { OdmaId = odmaid, DMS = DMS, WorkDirFilePath = DMS.PathFromOdmaId(odmaid) });
                return result;
            }
        }

        /// <summary>
        /// Finds the document of this folder by name: its OdmaId, or null
        /// </summary>
        public string FindDocument(string documentName)
        {
            List<string> found = DMS.Folder.FindDocument(OdmaId, documentName);
            // If the provider finds several documents with that name, only the first one's OdmaId
            // is returned.
            return found.Count > 0 ? found[0] : null;
        }

        public Folder CreateFolder(string name)
        {
            string odmaid = DMS.Folder.Create(OdmaId, name);
            // An empty id from the provider is treated as failure and returns null.
            return string.IsNullOrEmpty(odmaid) ? null : new Folder(odmaid, DMS);
        }

        public override bool Equals(object obj)
        {
            Folder other = obj as Folder;
            // The comparison is ordinal string equality, so two folders are equal only if their
            // OdmaIds match exactly, which agrees with GetHashCode.
            return other != null && other.OdmaId == OdmaId;
        }

        public override int GetHashCode()
        {
            return OdmaId == null ? 0 : OdmaId.GetHashCode();
        }
    }
}
