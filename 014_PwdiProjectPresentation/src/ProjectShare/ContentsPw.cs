/*
 * Wraps project-share folders and files as objects that call ProjectShareAPI using a project id
 * and the item's instance GUID. Folders enumerate and create children that point back to them
 * through Parent, which gives a tree whose Path is built from server metadata or from the parent
 * chain. A File keeps its server metadata (PsFile), fetching it lazily when built from an id and
 * name only. That metadata feeds downloads, URLs and custom properties. Downloads reuse an
 * existing local copy when the blob's MD5 or a saved modified-timestamp stamp file shows it is
 * current, and they leave the local file read-only.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.API.V1.Interface;
using Microsoft.WindowsAzure.Storage.Blob;
using System.Security.Cryptography;

namespace PwdiProjectPresentation.ProjectShare
{
    public abstract class ProjectShareObject : PwdiProject.NamedObject
    {
        public ConnectClientAPI ConnectClient { get; protected set; }

        /// <summary>
        /// Recursive. A root returns just Name, and a child appends its Name to the parent's Path,
        /// e.g. parent "Proj/Docs" gives "Proj/Docs/a.dgn".
        /// </summary>
        public virtual string Path
        {
            get
            {
                return Parent == null
                           ? Name
                           : CombinePathWitnName(Parent.Path);
            }
        }
        public Folder Parent { get; protected set; }

        public string IdString
        {
            get { return Id.ToString(); }
        }

        /// <summary>
        /// Delegates to the shared ConnectClient instance to replace a project id inside a server
        /// path with the project's name.
        /// </summary>
        protected static  string ResolveProjectIdToNameInPath(string path)
        {
            return PwdiProjectPresentation.ConnectClient.ConnectClient.Instance.ResolveProjectIdToNameInPath(path);
        }

        protected string CombinePathWitnName(string path)
        {
            // Avoids a doubled separator: "Proj/" + "a" and "Proj" + "a" both give "Proj/a".
            return path.EndsWith("/")
                       ? path + Name
                       : path + "/" + Name;
        }
    }
    /// <summary>
    /// Represents a file in the Project Share
    /// </summary>
    public class File : ProjectShareObject
    {
        /// <summary>
        /// Null when built with the id-and-name constructor until PsFile first fetches it. It is
        /// replaced in DownloadTo after a refreshed listing.
        /// </summary>
        private PsFile _psFile;
        private readonly string _projectId;

        internal File(string projectId, ConnectClientAPI connectClient, PsFile psFile, Folder parent)
        {
            _psFile = psFile;
            _projectId = projectId;
            Name = psFile.Name;
            Id = psFile.InstanceGuidId;
            ConnectClient = connectClient;
            Parent = parent;
        }

        internal File(string projectId, ConnectClientAPI connectClient, Guid instanceId, string name, Folder parent)
        {
            _projectId = projectId;
            Id = instanceId;
            ConnectClient = connectClient;
            Parent = parent;
            Name = name;
        }

        public override string Path
        {
            // Reading PsFile here can trigger a server fetch. The parent chain is used only if
            // that fetch yields null.
            get
            {
                return PsFile != null
                           ? CombinePathWitnName(ResolveProjectIdToNameInPath(PsFile.Path))
                           : base.Path;
            }
        }

        public HttpStatusCode Delete()
        {
            return ProjectShareAPI.DeleteFile(_projectId, IdString);
        }

        public string Url
        {
            // Url and FileInfo both go through the lazy PsFile, so the first access may call the
            // server.
            get { return PsFile.AccessUrl; }
        }

        public IFileInformation FileInfo
        {
            get { return PsFile; }
        }

        private PsFile PsFile
        {
            // Caches the first non-null result. A null result is not cached, so the next access
            // asks the server again.
            get { return _psFile ?? (_psFile = ProjectShareAPI.GetFile(_projectId, IdString)); }
        }

        public bool Exist
        {
            // Asked of the server on every read; not cached.
            get { return ProjectShareAPI.FileExist(_projectId, IdString); }
        }

        private static bool AreFilesSameBySize(string fileName1, string fileName2)
        {
            // Both files must exist. Only their lengths are compared.
            if (!System.IO.File.Exists(fileName1) || !System.IO.File.Exists(fileName2))
                return false;

            var file1 = new FileInfo(fileName1);
            var file2 = new FileInfo(fileName2);
            return file1.Length == file2.Length;
        }

        private static bool AreFilesSame(string fileName1, string fileName2)
        {
            // Equal length is required first, so the byte loop below ends with both streams at -1
            // together when the contents match. FileShare.ReadWrite lets files that other
            // processes hold open still be read.
            if (!AreFilesSameBySize(fileName1, fileName2))
                return false;

            int file1Byte;
            int file2Byte;

            using (var fs1 = new FileStream(fileName1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var fs2 = new FileStream(fileName2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // Read and compare a byte from each file until either a
                // non-matching set of bytes is found or until the end of
                // file1 is reached.
                do
                {
                    // Read one byte from each file.
                    file1Byte = fs1.ReadByte();
                    file2Byte = fs2.ReadByte();
                }
                while ((file1Byte == file2Byte) && (file1Byte != -1));
            }

            // Return the success of the comparison. "file1byte" is 
            // equal to "file2byte" at this point only if the files are 
            // the same.
            return file1Byte - file2Byte == 0;
        }

        /// <summary>
        /// Tries once. On failure it relists the parent folder (Parent must be non-null), takes the
        /// entry with the same InstanceId as replacement metadata, and retries once, e.g. to pick
        /// up a current access URL.
        /// </summary>
        public string DownloadTo(string folder, string name = null)
        {
            string fileName = TryDownloadTo(folder, name);
            
            if (string.IsNullOrEmpty(fileName))
            {
                HttpStatusCode status;
                var files = ProjectShareAPI.GetFiles(_projectId, Parent.IdString, out status);
                var psFile = files.FirstOrDefault(fi => fi.InstanceId == PsFile.InstanceId);
                if (psFile == null)
                {
                    // Logged with the flag false, and the caller gets null.
                    Ump.Provider.WriteError("Cannot find the file:" + Path, false);
                    return null;
                }
                _psFile = psFile;
                return TryDownloadTo(folder, name);
            }
            return fileName;
        }

        /// <summary>
        /// Base64 of the MD5 digest, the same encoding the blob's ContentMD5 property uses, so the
        /// two strings can be compared directly.
        /// </summary>
        static string ComputeHashMd5(string filename)
        {
            using (var md5 = MD5.Create())
            {
                using (var stream = System.IO.File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    byte[] hash = md5.ComputeHash(stream);
                    return Convert.ToBase64String(hash);
                }
            }
        }

        /// <summary>
        /// Stamp files sit in a "_stamp" subfolder, which is created on demand, named after the
        /// file without its extension. For example, C:\w\a.dgn maps to C:\w\_stamp\a.stamp.
        /// </summary>
        string GetFileStampName(string path)
        {
            var dir = System.IO.Path.GetDirectoryName(path);
            var name = System.IO.Path.GetFileNameWithoutExtension(path);
            dir = System.IO.Path.Combine(dir, "_stamp");
            if(!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            dir = System.IO.Path.Combine(dir, name + ".stamp");
            return dir;
        }

        string GetFileStamp(string path)
        {
            // Any I/O failure returns null, which never equals a server timestamp, so a download
            // follows.
            try
            {
                string fileStampName = GetFileStampName(path);
                if(System.IO.File.Exists(fileStampName))
                {
                    return System.IO.File.ReadAllText(fileStampName);
                }
            }
            catch {   }
            return null;
        }

        bool SetFileStamp(string path, string timeStamp)
        {
            // Returns false on failure. The only caller ignores the result.
            try
            {
                string fileStampName = GetFileStampName(path);
                System.IO.File.WriteAllText(fileStampName, timeStamp);
            }
            catch
            {
                return false;
            }
            return true;           
        }

        private static bool IsInsideFolder(string folder, string path)
        {
            // Both paths are normalised to full paths. The trailing separator stops "C:\work" from
            // matching "C:\work2\x". An empty folder means the current directory, and the check
            // ignores case.
            var baseDir = System.IO.Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
            if (!baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
            {
                baseDir += System.IO.Path.DirectorySeparatorChar;
            }
            var fullPath = System.IO.Path.GetFullPath(path);
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }
        
        public string TryDownloadTo(string folder, string name = null)
        {
            try
            {
                using (var wc = new WebClient())
                {
                    // Name defaults to the server-side Name. A name with ".." segments or a rooted
                    // path resolves elsewhere and is refused; the exception is caught below and
                    // logged.
                    var fileName = System.IO.Path.Combine(folder, string.IsNullOrEmpty(name) ? Name : name);
                    if (!IsInsideFolder(folder, fileName))
                    {
                        throw new InvalidOperationException("File name resolves outside the target folder.");
                    }

                    var download = true;
                    // An existing local file is kept when it is current. If the blob has no MD5
                    // and the server gives a modified timestamp, the stamp file decides. Otherwise
                    // the blob's MD5 must equal the local hash; a null MD5 with an empty timestamp
                    // never matches, so it downloads.
                    if (System.IO.File.Exists(fileName))
                    {
                        var blob = new CloudBlockBlob(new Uri(Url));
                        blob.FetchAttributes();
                        if(blob.Properties.ContentMD5==null && !string.IsNullOrEmpty(PsFile.ModifiedTimeStamp))
                        {
                            string storedModifiedTimeStamp = GetFileStamp(fileName);
                            if (storedModifiedTimeStamp == PsFile.ModifiedTimeStamp)
                            {
                                download = false;
                            }
                        }
                        else if (blob.Properties.ContentMD5 == ComputeHashMd5(fileName))
                        {
                            download = false;
                        }
                    }

                    if(download)
                    {
                        // Downloads to a temp file first, so a failed transfer leaves the existing
                        // local file intact. The read-only flag set by an earlier run must be
                        // cleared before File.Copy can overwrite the file.
                        string tempFileName = System.IO.Path.GetTempFileName();
                        wc.DownloadFile(Url, tempFileName);
                        if (System.IO.File.Exists(fileName))
                        {
                            System.IO.File.SetAttributes(fileName, System.IO.File.GetAttributes(fileName) & ~FileAttributes.ReadOnly);
                        }
                        System.IO.File.Copy(tempFileName, fileName, true);
                        System.IO.File.Delete(tempFileName);
                        // Records the server timestamp so the next call can skip the download by
                        // comparing stamps.
                        SetFileStamp(fileName, PsFile.ModifiedTimeStamp);
                    }
                    // Marked read-only both after a fresh download and when the existing copy was
                    // kept.
                    System.IO.File.SetAttributes(fileName, System.IO.File.GetAttributes(fileName) | FileAttributes.ReadOnly);
                    return fileName;
                }
            }
            catch
            {
                // Any failure, including a refused name, ends here and returns null, which
                // DownloadTo treats as the signal to refresh and retry.
                Ump.Provider.WriteError("Failed to download file:" + Path, false);
            }
            return null;
        }

        public HttpStatusCode Lock()
        {
            return ProjectShareAPI.Lock(_projectId, IdString);
        }

        public HttpStatusCode UnLock(long? fileSize = null)
        {
            return ProjectShareAPI.UnLock(_projectId, IdString, fileSize);
        }

        public HttpStatusCode UpdateFile(string filePath)
        {
            return ProjectShareAPI.UpdateFile(_projectId, IdString, filePath);
        }

        public bool IsLocked
        {
            get { return ProjectShareAPI.IsLocked(_projectId, IdString); }
        }

        public bool IsLockedByMe
        {
            get
            {
                // Without user information the answer is false. Otherwise the current user's id as
                // a string must equal the lock holder string returned by the server.
                var userInfo = ConnectClient.GetUserInformation();
                if(userInfo == null)
                {
                    return false;
                }

                var mybacString = userInfo.UserId.ToString();
                var lockedByString = ProjectShareAPI.LockedBy(_projectId, IdString);

                return lockedByString == mybacString;
            }
        }

        public List<CustomProperty> GetProperties()
        {
            return PsFile.CustomProperties;
        }

        public HttpStatusCode SetCustomProperty(string name, string value)
        {
            // Edits the cached metadata list in place, adding a new name or replacing the value of
            // the first exact match, then sends the whole list to the server.
            var properties = PsFile.CustomProperties;
            var existingProperty = properties.FirstOrDefault(p => p.Name == name);
            if (existingProperty == null)
            {
                properties.Add(new CustomProperty {Name = name, Value = value});
            }
            else
            {
                properties[properties.IndexOf(existingProperty)].Value = value;
            }
            return ProjectShareAPI.UpdateCustomProperties(_projectId, IdString, properties);
        }
    }

    public class Folder : ProjectShareObject
    {
        /// <summary>
        /// Read-only and never fetched lazily, unlike File's metadata, so a folder built from id
        /// and name always uses the parent chain for Path.
        /// </summary>
        private readonly PsFolder _psFolder;
        private readonly string _projectId;

        internal Folder(string projectId, ConnectClientAPI connectClient, PsFolder psFolder, Folder parent)
        {
            _psFolder = psFolder;
            _projectId = projectId;
            Name = psFolder.Name;
            Id = psFolder.InstanceGuidId;
            ConnectClient = connectClient;
            Parent = parent;
        }

        internal Folder(string projectId, ConnectClientAPI connectClient, Guid instanceId, string name, Folder parent)
        {
            _projectId = projectId;
            Id = instanceId;
            ConnectClient = connectClient;
            Parent = parent;
            Name = name;
        }

        public override string Path
        {
            get
            {
                return _psFolder!=null
                           ? CombinePathWitnName(ResolveProjectIdToNameInPath(_psFolder.Path))
                           : base.Path;
            }
        }

        public bool Exist
        {
            get { return ProjectShareAPI.FolderExist(_projectId, IdString); }
        }

        /// <summary>
        /// OK or Created returns a child Folder whose Parent is this folder. Any other status is
        /// logged with the flag true and gives null. An exception is logged with the flag false and
        /// also gives null.
        /// </summary>
        public Folder CreateFolder(string name, string description = null)
        {
            try
            {
                PsFolder folder;
                var status = ProjectShareAPI.CreateFolder(_projectId, name, IdString, out folder, description);
                if (status == HttpStatusCode.OK || status == HttpStatusCode.Created)
                {
                    return new Folder(_projectId, ConnectClient, folder, this);
                }
                Ump.Provider.WriteError(LocalizedStrings.Folder_CreateFolder_Failed_to_create_the_folder_ + " " +
                                        ErrorUtils.ToErrorDescription(status, LocalizedStrings.Folder_CreateFolder_File),
                                        true);
                return null;
            }
            catch
            {
                Ump.Provider.WriteError("Failed to create the folder in:" + Path, false);
            }
            return null;
        }

        public bool Rename(string name, string description)
        {
            try
            {
                // Only OK or Created count as success. Other statuses and exceptions are logged
                // and give false.
                var status = ProjectShareAPI.RenameFolder(_projectId, name, IdString, description);
                if (status == HttpStatusCode.OK || status == HttpStatusCode.Created)
                {
                    return true;
                }
                Ump.Provider.WriteError(LocalizedStrings.Folder_Rename_Cannot_rename_the_folder_ + " " +
                                        ErrorUtils.ToErrorDescription(status, LocalizedStrings.Folder_Rename_Folder),
                                        true);
                return false;

            }
            catch
            {
                Ump.Provider.WriteError("Failed to rename the folder:" + Path, false);
            }
           
            return false;
        }

        public IEnumerable<File> GetFiles(out HttpStatusCode status)
        {
            // The server call runs at once so status is set. The File wrappers are created lazily,
            // anew on each enumeration.
            return ProjectShareAPI.GetFiles(_projectId, IdString, out status).Select(sf => new File(_projectId, ConnectClient, sf, this));
        }

        public IEnumerable<File> Files
        {
            // Discards the status; a caller that needs it should use GetFiles.
            get
            {
                HttpStatusCode status;
                return GetFiles(out status);
            }
        }

        public IEnumerable<Folder> GetFolders(out HttpStatusCode status)
        {
            return
                ProjectShareAPI.GetFolders(_projectId, IdString, out status).Select(
                    sf => new Folder(_projectId, ConnectClient, sf, this));
        }

        public IEnumerable<Folder> Folders
        {
            get
            {
                HttpStatusCode status;
                return GetFolders(out status);
            }
        }

        public File CreateFile(string localPath, out HttpStatusCode status, bool alowOverwrite = true)
        {
            // The share name is the file-name part of the local path.
            return CreateFile(System.IO.Path.GetFileName(localPath), localPath, out status, alowOverwrite);
        }

        public File CreateFile(string name, string localPath, out HttpStatusCode status, bool alowOverwrite = true)
        {
            // With overwrite allowed, the first file with the same exact name is updated in place.
            // If that update does not return OK, a new file is created instead.
            if (alowOverwrite)
            {
                var existingFile = Files.FirstOrDefault(file => file.Name == name);
                if (existingFile != null && existingFile.UpdateFile(localPath) == HttpStatusCode.OK)
                {
                    status = HttpStatusCode.OK;
                    return existingFile;
                }
            }

            PsFile psFolder;
            // Success is reported as OK for both OK and Created. A failure logs the error and
            // passes the server status back through the out parameter.
            var createStatus = ProjectShareAPI.CreateFile(_projectId, name, IdString, localPath, out psFolder);
            if (createStatus == HttpStatusCode.OK || createStatus == HttpStatusCode.Created)
            {
                status = HttpStatusCode.OK;
                return new File(_projectId, ConnectClient, psFolder, this);
            }
            Ump.Provider.WriteError(LocalizedStrings.Folder_CreateFile_Cannot_create_document_ + " " +
                                    ErrorUtils.ToErrorDescription(createStatus, LocalizedStrings.Folder_CreateFile_File),
                                    true);
            status = createStatus;
            return null;
        }
    }
}
