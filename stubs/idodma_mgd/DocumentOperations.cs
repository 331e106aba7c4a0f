// Stand-in for the DMS client's document operations over the folder-tree data source (see DataSource.cs):
// the server copy is the file in the data source, the local copy is its mirror in the working directory.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    internal class DocumentOperations : IDocumentOperations, IDocumentInfo
    {
        readonly Provider m_provider;
        DataSource Data { get { return m_provider.Data; } }

        public DocumentOperations(Provider provider)
        {
            m_provider = provider;
        }

        bool IsOutToOther(Props p) { return p["state"] == "out" && p["outuser"] != Data.User; }
        bool IsOutToMe(Props p) { return p["state"] == "out" && p["outuser"] == Data.User; }

        void CheckOut(string file, Props p)
        {
            p["state"] = "out";
            p["outuser"] = Data.User;
            p["outpath"] = Data.LocalPath(file);
            p.Save();
        }

        static void CheckIn(Props p)
        {
            p["state"] = "in";
            p["outuser"] = null;
            p["outpath"] = null;
            p.Save();
        }

        string Fetch(string file)
        {
            string local = Data.LocalPath(file);
            Directory.CreateDirectory(Path.GetDirectoryName(local));
            if (File.Exists(local)) File.SetAttributes(local, FileAttributes.Normal);
            File.Copy(file, local, true);
            return local;
        }

        public bool Open(string documentOdmaid, OpenDocumentMode mode, out string documentPath, out bool readOnly)
        {
            documentPath = null;
            readOnly = true;
            string file = Data.DocFile(documentOdmaid);
            if (file == null || !m_provider.IsLoggedIn) return false;
            Props p = DocProps(file);
            const OpenDocumentMode readOnlyModes = OpenDocumentMode.ReadOnly | OpenDocumentMode.CopyReadOnly | OpenDocumentMode.Browse
                | OpenDocumentMode.ForReference | OpenDocumentMode.Attach | OpenDocumentMode.GET_ATTACH;
            bool wantWrite = (mode & readOnlyModes) == 0;
            string local = Data.LocalPath(file);
            if ((mode & OpenDocumentMode.ThrowIfDocumentAlreadyOpen) != 0 && IsOutToMe(p) && File.Exists(local))
                throw new InvalidOperationException("The document is already open: " + documentOdmaid);
            if (wantWrite && !IsOutToOther(p))
            {
                if (!IsOutToMe(p) || !File.Exists(local)) Fetch(file);
                CheckOut(file, p);
                readOnly = false;
            }
            else if (!IsOutToMe(p) || !File.Exists(local) || (mode & OpenDocumentMode.RefreshCopy) == OpenDocumentMode.RefreshCopy)
            {
                Fetch(file);
            }
            else readOnly = false;
            documentPath = local;
            return true;
        }

        public bool Close(string documentOdmaid, CloseDocumentMode mode)
        {
            string file = Data.DocFile(documentOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            string local = Data.LocalPath(file);
            // Revert and free give the checkout back and leave the server copy as it was; keeping the storage checkout
            // leaves the document out and its local copy in place.
            bool revert = (mode & (CloseDocumentMode.CloseWithRevert | CloseDocumentMode.Free | CloseDocumentMode.CloseAndFree)) != 0;
            if ((mode & CloseDocumentMode.KeepStorageCheckout) != 0) return true;
            if (IsOutToMe(p))
            {
                if (!revert && File.Exists(local)) File.Copy(local, file, true);
                CheckIn(p);
            }
            if ((mode & CloseDocumentMode.ForceLeaveCopy) != CloseDocumentMode.ForceLeaveCopy && File.Exists(local)) File.Delete(local);
            else if (revert && File.Exists(local)) Fetch(file);
            return true;
        }

        public string Create(DmsApi.Folder folder, string name, ref string newfilename, string description)
        {
            string dir = folder == null ? null : Data.FolderDir(folder.OdmaId);
            if (dir == null) return null;
            string fileName = Path.GetFileName(string.IsNullOrEmpty(newfilename) ? name : newfilename);
            string file = Path.Combine(dir, fileName);
            if (File.Exists(file)) return null;
            File.WriteAllBytes(file, new byte[0]);
            Props p = DocProps(file);
            p["id"] = Data.NextDocumentId().ToString();
            p["version"] = "1";
            if (!string.IsNullOrEmpty(name)) p["name"] = name;
            if (!string.IsNullOrEmpty(description)) p["description"] = description;
            CheckOut(file, p);
            newfilename = Fetch(file);
            return Data.DocOdmaid(p.Id);
        }

        public bool Lock(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            if (IsOutToOther(p)) return false;
            if (!File.Exists(Data.LocalPath(file))) Fetch(file);
            CheckOut(file, p);
            return true;
        }

        /// <summary>
        /// Releases the lock: the local copy, changed or not, goes back to the server (a check-in)
        /// </summary>
        public bool UnLock(string documenOdmaid, bool silent)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            if (IsOutToOther(p)) return false;
            if (IsOutToMe(p))
            {
                string local = Data.LocalPath(file);
                if (File.Exists(local) && !FilesEqual(local, file)) File.Copy(local, file, true);
                CheckIn(p);
            }
            return true;
        }

        public bool Free(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            if (IsOutToOther(p)) return false;
            if (IsOutToMe(p)) CheckIn(p);
            Fetch(file);
            return true;
        }

        /// <summary>
        /// Fetches the server copy, but the local copy of a document checked out to the user is its edit and stays unless
        /// Force asks for the server copy; DoNotForceRefresh keeps any local copy there is, and
        /// MakeWritable clears the read-only attribute of the copy. No references are fetched and no progress or dialog is shown.
        /// </summary>
        public bool UpdateLocalCopy(string documenOdmaid, UpdateDocumentFlags flags, out string path)
        {
            path = null;
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            string local = Data.LocalPath(file);
            bool force = (flags & UpdateDocumentFlags.Force) != 0;
            bool keep = !force && File.Exists(local) && (IsOutToMe(DocProps(file)) || (flags & UpdateDocumentFlags.DoNotForceRefresh) != 0);
            path = keep ? local : Fetch(file);
            if ((flags & UpdateDocumentFlags.MakeWritable) != 0) File.SetAttributes(path, FileAttributes.Normal);
            return true;
        }

        public bool UpdateLocalCopy(List<string> documenOdmaids)
        {
            bool ok = true;
            string path;
            foreach (string odmaid in documenOdmaids) ok &= UpdateLocalCopy(odmaid, UpdateDocumentFlags.Default, out path);
            return ok;
        }

        public bool UpdateServerCopy(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            string local = Data.LocalPath(file);
            if (!IsOutToMe(p) || !File.Exists(local)) return false;
            File.Copy(local, file, true);
            return true;
        }

        public bool Purge(string documenOdmaid)
        {
            return Data.DocFile(documenOdmaid) != null;
        }

        public bool Delete(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            Props p = DocProps(file);
            if (IsOutToOther(p)) return false;
            string local = Data.LocalPath(file);
            if (File.Exists(local)) File.Delete(local);
            File.Delete(file);
            File.Delete(p.FilePath);
            return true;
        }

        public string SaveAs(string documenOdmaid, string folderOdmaid, string newName)
        {
            string file = Data.DocFile(documenOdmaid);
            string dir = Data.FolderDir(folderOdmaid);
            if (file == null || dir == null) return null;
            string target = Path.Combine(dir, Path.GetFileName(newName));
            if (File.Exists(target)) return null;
            string local = Data.LocalPath(file);
            File.Copy(IsOutToMe(DocProps(file)) && File.Exists(local) ? local : file, target);
            Props p = DocProps(target);
            foreach (var kv in DocProps(file).Items.ToList()) p[kv.Key] = kv.Value;
            p["id"] = Data.NextDocumentId().ToString();
            p["name"] = null;
            CheckOut(target, p);
            Fetch(target);
            return Data.DocOdmaid(p.Id);
        }

        public bool AddAuditRecord(string documenOdmaid, string auditRecord)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            File.AppendAllText(DocProps(file).FilePath.Replace(".props", ".audit"), DateTime.Now.ToString("s") + " " + Data.User + " " + auditRecord + System.Environment.NewLine);
            return true;
        }

        public bool OpenInApplication(string documenOdmaid, bool readOnly)
        {
            if (Data.DocFile(documenOdmaid) == null) return false;
            m_provider.RaiseDocumentOpened(documenOdmaid, readOnly);
            return true;
        }

        public bool OpenInApplication(string documenOdmaid)
        {
            return OpenInApplication(documenOdmaid, false);
        }

        public bool SaveLocally(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file != null && File.Exists(Data.LocalPath(file));
        }

        public bool IncrementDocLockCounter(string documenOdmaid)
        {
            return Data.DocFile(documenOdmaid) != null;
        }

        public bool ShowInBrowser(string documenOdmaid)
        {
            return false;
        }

        public DocumentUsageType IsUsedByPartner(string documentOdmaid)
        {
            string file = Data.DocFile(documentOdmaid);
            if (file == null) return DocumentUsageType.NotUsed;
            return IsOutToOther(DocProps(file)) ? DocumentUsageType.UsedForWrite : DocumentUsageType.NotUsed;
        }

        public string CreateVersion(string documentOdmaid, string versionName)
        {
            string file = Data.DocFile(documentOdmaid);
            if (file == null) return null;
            Props p = DocProps(file);
            if (IsOutToMe(p)) UpdateServerCopy(documentOdmaid);
            p["version"] = string.IsNullOrEmpty(versionName) ? (GetVersionNum(documentOdmaid) + 1).ToString() : versionName;
            p.Save();
            return Data.Moniker(file);
        }

        // ---- IDocumentInfo

        Props DocProps(string file) { return Data.DocProps(file); }

        Props PropsOf(string odmaid)
        {
            string file = Data.DocFile(odmaid);
            return file == null ? null : DocProps(file);
        }

        public string GetName(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return null;
            return DocProps(file)["name"] ?? Path.GetFileName(file);
        }

        public bool SetName(string documenOdmaid, string newName)
        {
            Props p = PropsOf(documenOdmaid);
            if (p == null) return false;
            p["name"] = newName;
            p.Save();
            return true;
        }

        public string GetFileName(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? null : Path.GetFileName(file);
        }

        public bool SetFileName(string documenOdmaid, string newFileName)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            string target = Path.Combine(Path.GetDirectoryName(file), Path.GetFileName(newFileName));
            if (File.Exists(target)) return false;
            Props p = DocProps(file);
            p.Save();   // the id stays with the renamed document
            string local = Data.LocalPath(file);
            File.Move(file, target);
            File.Move(p.FilePath, DocProps(target).FilePath);
            if (File.Exists(local)) File.Move(local, Data.LocalPath(target));
            Props moved = DocProps(target);
            if (moved["outpath"] != null) { moved["outpath"] = Data.LocalPath(target); moved.Save(); }
            return true;
        }

        public string GetDescription(string documenOdmaid)
        {
            Props p = PropsOf(documenOdmaid);
            return p == null ? null : p["description"];
        }

        public string GetVersion(string documenOdmaid)
        {
            Props p = PropsOf(documenOdmaid);
            return p == null ? null : p["version"] ?? "";
        }

        public long GetVersionNum(string documenOdmaid)
        {
            long num;
            return long.TryParse(GetVersion(documenOdmaid), out num) ? num : 1;
        }

        // The data source keeps a document's latest version only (CreateVersion files the new version in its place): the
        // version string of that version, which the callers (the project editor, 014/079) compare with GetVersion.
        public string GetLatestVersion(string documenOdmaid)
        {
            return GetVersion(documenOdmaid);
        }

        public DateTime GetUpdateTime(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? DateTime.MinValue : File.GetLastWriteTime(file);
        }

        public DateTime GetCreateTime(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? DateTime.MinValue : File.GetCreationTime(file);
        }

        public string GetMimeType(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return null;
            switch (Path.GetExtension(file).ToLowerInvariant())
            {
                case ".txt": return "text/plain";
                case ".xml": return "text/xml";
                case ".pdf": return "application/pdf";
                default: return "application/octet-stream";
            }
        }

        public DocumentStates GetState(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return DocumentStates.Undefined;
            Props p = DocProps(file);
            DocumentStates state = p["state"] == "out" ? DocumentStates.CheckedOut : DocumentStates.In;
            if (IsOutToOther(p)) state |= DocumentStates.ReadOnlyAccess;
            string local = Data.LocalPath(file);
            if (File.Exists(local))
            {
                if (FilesEqual(local, file)) state |= DocumentStates.CopyUpToDate;
                else if (IsOutToMe(p)) state |= DocumentStates.LocallyModified;
            }
            return state;
        }

        static bool FilesEqual(string a, string b)
        {
            return File.ReadAllBytes(a).SequenceEqual(File.ReadAllBytes(b));
        }

        public string GetMoniker(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? null : Data.Moniker(file);
        }

        public bool GetIsOutToMe(string documenOdmaid)
        {
            Props p = PropsOf(documenOdmaid);
            return p != null && IsOutToMe(p);
        }

        public bool GetIsModifiedLocally(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null) return false;
            string local = Data.LocalPath(file);
            return File.Exists(local) && !FilesEqual(local, file);
        }

        public bool GetIsWritable(string documenOdmaid)
        {
            Props p = PropsOf(documenOdmaid);
            return p != null && !IsOutToOther(p);
        }

        public string GetRelativePath(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? null : Data.RelativePath(file).Replace(Path.DirectorySeparatorChar, '/');
        }

        public string GetParentFolder(string documenOdmaid)
        {
            string file = Data.DocFile(documenOdmaid);
            return file == null ? null : Data.FolderOdmaid(Path.GetDirectoryName(file));
        }

        public string GetProfile(string documenOdmaid)
        {
            return null;
        }

        public string GetLastCheckedoutBy(string documenOdmaid)
        {
            Props p = PropsOf(documenOdmaid);
            return p == null ? null : p["outuser"];
        }

        public string GetOriginalDocument(string documenOdmaid)
        {
            return Data.DocFile(documenOdmaid) == null ? null : documenOdmaid;
        }
    }
}
