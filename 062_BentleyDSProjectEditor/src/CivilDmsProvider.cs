/*
 * Adapts the document-management provider behind Dms.Provider to DmsInterface: it maps local paths
 * to and from document ids, fetches local copies, imports files as new documents, locks and
 * unlocks them, and records references and satellites. Reference-id lookups can be answered from a
 * per-master cache, which is filled on the first lookup and cleared whenever caching is switched.
 * Imports create the document, may copy the local file over its working file, and then unlock it
 * unless the caller keeps it out. Project associations and data-shortcut references are both
 * stored as provider references, told apart by their reference type and the project's sentinel
 * ids.
 */
using CivilDataShortcut;
using DmsApi;
using DmsApi.Dialogs;
using DmsApi.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Bentley.DSProjectEditor
{
    public partial class CivilDmsProvider : DmsInterface
    {
        //Project reference marker
        public const long Project_RefElmID = long.MaxValue;
        /// <summary>
        /// Paired with Project_RefElmID in RegisterProjectAssotiation, so a project association
        /// carries maximum-range sentinel ids instead of real element and model ids.
        /// </summary>
        public const int Project_ModelID = Int32.MaxValue - 1;
        /// <summary>
        /// Fetches or refreshes the local copy with no progress bar and returns the path
        /// UpdateLocalCopy reports; its success flag is discarded.
        /// </summary>
        public string CopyOutDocument(string documentOdmaid)
        {
           string path = "";
          Dms.Provider.Document.UpdateLocalCopy(documentOdmaid, UpdateDocumentFlags.NoProgressBarOnFetch, out path);
            return path;
        }

        /// <summary>
        /// Same fetch as above, but with Force added, and it returns UpdateLocalCopy's success flag
        /// instead of a path.
        /// </summary>
        public bool CopyOutDocument(string documentOdmaid, string localPath)
        { 
            return Dms.Provider.Document.UpdateLocalCopy(documentOdmaid, UpdateDocumentFlags.Force | UpdateDocumentFlags.NoProgressBarOnFetch, out localPath);
        }

        /// <summary>
        /// Get DMS container of the file and actual Local path of the path
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="actualPath"></param>
        /// <returns></returns>
        public string GetDmsLocationByFolderPath(string filename, out string actualPath)
        {
            // The folder comes from the full path, while actualPath re-roots only the file name in
            // the working directory; for example, "C:\proj\a.dgn" gives WorkingDirectory combined
            // with "a.dgn".
            DmsApi.Folder folder = Dms.Provider.FolderFromPath(filename);
            string fileName = System.IO.Path.GetFileName(filename);
            // GetFileName returns null only for null input, and in that case actualPath is "".
            actualPath = fileName != null ? System.IO.Path.Combine(Dms.Provider.WorkingDirectory, fileName) : "";
            return folder.OdmaId;
        }

        public string GetFilePathByOdmaid(string odmaid)
        {
            return Dms.Provider.PathFromOdmaId(odmaid);
        }

        public string GetOdmaidByFilename(string filename)
        {
            return Dms.Provider.OdmaIdFromPath(filename);
        }

        private bool _enableReferenceInformationCaching;
        public bool EnableReferenceInformationCaching
        {
            get
            {
                return _enableReferenceInformationCaching;
            }
            set
            {
                // Any change clears the cache, so entries loaded during an earlier caching period
                // are not reused after caching is turned back on.
                if (_enableReferenceInformationCaching != value) _odmaidToRefinfoList.Clear();
                _enableReferenceInformationCaching = value;
            }
        }
        
        /// <summary>
        /// Maps a master odmaid to its direct references, keyed by element id and holding the
        /// referenced odmaid.
        /// </summary>
        private Dictionary<string, Dictionary<ulong, string>> _odmaidToRefinfoList = 
            new Dictionary<string, Dictionary<ulong, string>>();

        public string GetOdmaidByReferenceId(string masterOdmaid, ulong refelmId)
        {
            if(EnableReferenceInformationCaching )
            {
                // The first lookup for a master loads all of its direct references in one call;
                // ToDictionary throws if two of them share an element id.
                if (!_odmaidToRefinfoList.TryGetValue(masterOdmaid, out var refInfo))
                {
                    var odmids = Dms.Provider.References.GetDirectReferences(masterOdmaid).ToDictionary(r => r.ElementID,r=>r.Odmaid);
                    _odmaidToRefinfoList.Add(masterOdmaid, odmids);
                }

                if (!_odmaidToRefinfoList.TryGetValue(masterOdmaid, out refInfo)) return null;
                // An unknown element id gives null, as the uncached branch does.
                if (!refInfo.TryGetValue(refelmId, out var Odmaid)) return null;
                return Odmaid;
            }
            // With caching off, every call queries the provider for the single reference.
            ReferenceInformation refInfol = Dms.Provider.References.GetReferenceByRefElmId(masterOdmaid, refelmId);
            if (refInfol == null) return null;
            return refInfol.Odmaid;
        }

        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName)
        {
            return ImportDocument(dmsFolder, localPath, leaveOut, bCopy, bIncludeExtIntoName, true);
        }

        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName, bool forceSilent)
        {
            Folder folder = new Folder(dmsFolder, Dms.Provider);
            string wipFileName = System.IO.Path.GetFileName(localPath);
            // With bIncludeExtIntoName false, "road.dgn" is proposed as "road".
            string proposedName = bIncludeExtIntoName
                                  ? System.IO.Path.GetFileName(localPath)
                                  : System.IO.Path.GetFileNameWithoutExtension(localPath);
            // Create receives wipFileName by ref, and that value is the file the later copy
            // overwrites.
            string odmaId =  Dms.Provider.Document.Create(folder, proposedName, ref wipFileName, System.IO.Path.GetFileName(localPath));

            // If creation yields no id and dialogs are allowed, the user picks the target through
            // Save As; cancelling returns an empty string.
            if (!forceSilent && String.IsNullOrEmpty(odmaId))
            {
                if (Dms.Provider.UI.SaveAsDocument("", odmaId, null, SaveFormat.FromExtension(System.IO.Path.GetExtension(localPath)), proposedName, folder, out odmaId, true, true, false, false, false, null) != DmsDialogResult.OK)
                {
                    return String.Empty;
                }

                wipFileName = Dms.Provider.PathFromOdmaId(odmaId); 
                // In the dialog case, copying is forced so the chosen document's working file
                // receives the local file's content.
                bCopy = true;
            }

            if (bCopy)  File.Copy(localPath, wipFileName, true);

            // leaveOut keeps the document locked; otherwise it is unlocked silently.
            if (!leaveOut)  Dms.Provider.Document.UnLock(odmaId, true);

            return odmaId;
        }

        public string ImportDocument(string localPath, bool leaveOut)
        {
            var dlg = new ImportDocumentDialog(Dms.Provider)
            {
                LocalPath = localPath,
                AllowComments = false
            };
            dlg.AllowDSSwitch = false;

            // Any result other than OK returns "" and copies nothing.
            var result = dlg.ShowDialog();
            if (result == DmsDialogResult.OK)
            {
                File.Copy(localPath, Dms.Provider.PathFromOdmaId(dlg.NewDocumentOdmaid), true);
                return dlg.NewDocumentOdmaid;
            }
            return "";
        }

        public bool IsDmsEnabled()
        {
            return !Dms.Provider.IsDmsOff;
        }

        public bool IsLoggedIn()
        {
            return Dms.Provider.IsLoggedIn;
        }

        public bool RegisterProjectAssotiation(string projectOdmaId, string documentOdmaId)
        {
            // The reference points from the document to the project, using the user reference type
            // and the sentinel ids.
            ReferenceInformation refInfo = new ReferenceInformation() { Odmaid = projectOdmaId, ElementID = Project_RefElmID, ModelId = Project_ModelID, Type = ReferenceTypes.OdReferenceUser };
            return Dms.Provider.References.Add(documentOdmaId, refInfo);
        }
        
        /// <summary>
        /// Each entry is added with the data-shortcut type, and the method returns true whatever
        /// each Add returns; an empty list adds nothing.
        /// </summary>
        public bool RegisterDataShortcutReference(string projectOdmaid, IList<DataShortcutRefInfo> referneces)
        {
            foreach (var r in referneces)
            {
                ReferenceInformation refInfo = new ReferenceInformation()
                {
                    Odmaid = r.ReferenceODMAID,
                    ElementID = r.RefElmID,
                    ModelId = r.ModelID,
                    MasterModelId = r.MasterModelID,
                    Type = ReferenceTypes.OdReferenceDS
                };
                Dms.Provider.References.Add(projectOdmaid, refInfo);
            }

            return true;
        }

        public bool RegisterSatellite(string masterOdmaId, string satelliteOdmaId)
        {
            return Dms.Provider.Satellites.Add(masterOdmaId, satelliteOdmaId);
        }

        public bool LockDocument(string odmaId)
        {
            return Dms.Provider.Document.Lock(odmaId);
        }

        public bool UnlockDocument(string odmaId)
        {
            // Passes false as UnLock's second argument, where UnlockDocumentSilent passes true.
            return Dms.Provider.Document.UnLock(odmaId, false);
        }

        public bool UnlockDocumentSilent(string odmaId)
        {
            return Dms.Provider.Document.UnLock(odmaId, true);
        }

        public void WriteError(string message)
        {
           
        }

        public void WriteLog(string message)
        {
           
        }

      
    }
}
