/*
 * Keeps a project file stored in ProjectShare in step with a working copy in the temp folder,
 * behind the IProjectDocument interface. The server file is the first file in the project root
 * folder that carries the PwdiProject custom property. It is cached in _file, and most members
 * reach it through the File property. Lock downloads the server copy before locking, and Unlock
 * uploads the working copy before unlocking, so edits are made between those two calls. _locked
 * records only whether this instance took the lock.
 */
using Bentley.Connect.Client.API.V1.Interface;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using System.IO;
using System.Linq;
using System.Net;
using File = PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation.ProjectStorage
{
    public class ProjectShareDocument : IProjectDocument
    {
        private readonly string _projectId;
        private string _moniker;
        private bool _locked = false;
        private File _file = null;
        private string _folderRoot = null;

        /// <summary>
        /// Marker custom property: Create sets it with an empty value, and lookups take the first
        /// root file that has it, whatever its value.
        /// </summary>
        private const string PwdiProjectProperty = "PwdiProject";

        private string _projectName = null;
        /// <summary>
        /// A null or empty name is not cached, so each read then calls GetProjectInfo again.
        /// </summary>
        private string ProjectName
        {
            get
            {
                if (!string.IsNullOrEmpty(_projectName)) return _projectName;
                var projectInfo = ConnectClient.ConnectClient.Instance.GetProjectInfo(_projectId);
                _projectName = projectInfo.Name;
                return _projectName;
            }
        }


        private string _projectFileName = null;
        /// <summary>
        /// Resolved in this order: the cached name, the name of _file, the first root file with the
        /// marker property, and otherwise the project name plus ".PwdiProj" (for example, project
        /// "Bridge" gives "Bridge.PwdiProj").
        /// </summary>
        private string ProjectFileName
        {
            get
            {
                if (!string.IsNullOrEmpty(_projectFileName)) return _projectFileName;

                if (_file != null)
                {
                    _projectFileName = _file.Name;
                    return _projectFileName;
                }
                var root = ConnectClient.ConnectClient.Instance.GetProjectRoot(_projectId);
                if (root != null)
                {
                    var projectFile = root.Files.FirstOrDefault(f =>
                            f.GetProperties().Any(p => p.Name == PwdiProjectProperty));
                    if (projectFile != null)
                    {
                        _projectFileName = projectFile.Name;
                    }
                }
                if (string.IsNullOrEmpty(_projectFileName)) _projectFileName = $"{ProjectName}.PwdiProj";
                return _projectFileName;
            }
        }

        
        /// <summary>
        /// Lazy lookup of the marked root file; while no file is found it stays null, and each
        /// access queries the server again.
        /// </summary>
        private File File
        {
            get
            {
                if (_file == null)
                {
                    var root = ConnectClient.ConnectClient.Instance.GetProjectRoot(_projectId);
                    if (root != null)
                    {
                        _file = root.Files.FirstOrDefault(f =>
                            f.GetProperties().Any(p => p.Name == PwdiProjectProperty));
                    }
                }
                return _file;
            }
        }



        public ProjectShareDocument(string projectId, string moniker = null)
        {
            _projectId = projectId;
            _moniker = moniker;

            //get the root folder for the project
            var targetDir1 = Path.Combine(Path.GetTempPath(), "ProjectStrorage");
            // Each project gets its own subfolder, TEMP\ProjectStrorage\<projectId>, which holds
            // the working copy that downloads replace and uploads read.
            if (!Directory.Exists(targetDir1)) Directory.CreateDirectory(targetDir1);
            _folderRoot = Path.Combine(targetDir1, projectId);
            if (!Directory.Exists(_folderRoot)) Directory.CreateDirectory(_folderRoot);
        }


        public string Moniker
        {
            get
            {
                // Without a moniker from the caller, the project name is used.
                if (_moniker == null)
                {
                    var projectInfo = ConnectClient.ConnectClient.Instance.GetProjectInfo(_projectId);
                    _moniker = projectInfo.Name;
                }
                return _moniker;
            }
        }

        public bool Exists
        {
            get
            {
                HttpStatusCode status;
                return GetExist(out status);
            }
        }

        /// <summary>
        /// With a cached file, status is OK without a call and existence comes from the server.
        /// Otherwise status comes from listing the root, or is NotFound when no root is returned,
        /// and any marked file found is cached in _file.
        /// </summary>
        public bool GetExist(out HttpStatusCode status)
        {
            if (_file != null)
            {
                status = HttpStatusCode.OK;
                return _file.Exist;
            }

            var root = ConnectClient.ConnectClient.Instance.GetProjectRoot(_projectId);
            if (root == null)
            {
                status = HttpStatusCode.NotFound;
                return false;
            }
            _file = root.GetFiles(out status).FirstOrDefault(f =>
                f.GetProperties().Any(p => p.Name == PwdiProjectProperty));
            return _file != null;
        }

        private string _applicationFilePath = null;
        public string ApplicationFilePath
        {
            get
            {
                // Cached on first read, so the path keeps the file name that was resolved at that
                // moment.
                if (string.IsNullOrEmpty(_applicationFilePath))
                {
                    _applicationFilePath = Path.Combine(_folderRoot, ProjectFileName);
                }
                return _applicationFilePath;
            }
        }

        

        /// <summary>
        /// Local flag, set by Lock and cleared by Unlock, Free, Create and Delete. LockedOnServer
        /// instead asks the server and is true whoever holds the lock.
        /// </summary>
        public bool Locked => _locked;

        public bool LockedOnServer => File != null && File.IsLocked;


        public string ID => _projectId;

        public string FolderOdmaId => string.Empty;

        public string LockDetails => string.Empty;

        public HttpStatusCode Close()
        {
            // Only a lock taken through this instance is released, which also uploads the working
            // copy. A ProjectShareStorageException from Unlock is reported as its RequestResult.
            if (_locked)
            {
                try
                {
                    return Unlock();
                }
                catch (ProjectShareStorageException e)
                {
                    return e.RequestResult;
                }
            }
            return HttpStatusCode.OK;
        }

        /// <summary>
        /// Releases the server lock without uploading, passing the working copy's size. Any
        /// exception, such as a missing working copy, gives Forbidden and leaves _locked unchanged.
        /// </summary>
        public HttpStatusCode Free()
        {
            try
            {
                if (File == null)
                    return HttpStatusCode.NotFound;
                var res = File.UnLock(new FileInfo(ApplicationFilePath).Length);
                if (res == HttpStatusCode.OK)
                    _locked = false;
                return res;
            }
            catch
            { }

            return HttpStatusCode.Forbidden;
        }

        /// <summary>
        /// Lock the file in ProjectShare. 
        /// Updates the local copy before locking.
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode Lock()
        {
            if (File == null)
                return HttpStatusCode.NotFound;
            // The working copy is refreshed first, so edits start from the server version; a
            // failed download stops before any lock is requested.
            var res = UpdateLocalCopy();
            if (res != HttpStatusCode.OK)
                return res;
            res = File.Lock();
            if (res == HttpStatusCode.OK)
            {
                _locked = true;
                return HttpStatusCode.OK;
            }
            // A failed lock request still counts as success when the current user already holds
            // the lock.
            if (!File.IsLockedByMe)
                return HttpStatusCode.Forbidden;
            else
            {
                _locked = true;
                return HttpStatusCode.OK;
            }
        }

        public HttpStatusCode Purge()
        {
            //can't purge local copy -> return OK always
            return HttpStatusCode.OK;
        }

        public HttpStatusCode SaveLocally()
        {
            //already saved
            return HttpStatusCode.OK;
        }

        public HttpStatusCode Unlock()
        {
            try
            {
                if (File == null)
                    return HttpStatusCode.NotFound;
                // The upload comes before the unlock so the server has the edits before anyone
                // else can lock the file. The two typed exceptions carry the failing status and
                // are rethrown, while any other exception yields Forbidden.
                var res = UpdateServerCopy();
                if (res != HttpStatusCode.OK)
                    throw new FailedToUpdateException(res);
                res = File.UnLock(new FileInfo(ApplicationFilePath).Length);
                if (res != HttpStatusCode.OK)
                    throw new FailedToUnlockException(res);

                _locked = false;
                return res;
            }
            catch (ProjectShareStorageException)
            {
                throw;
            }
            catch
            { }
            
            return HttpStatusCode.Forbidden;
        }

        public HttpStatusCode Create()
        {
            //create and upload the file
            var root = ConnectClient.ConnectClient.Instance.GetProjectRoot(_projectId);
            if (root == null)
                return HttpStatusCode.NotFound;

            HttpStatusCode fileStatus;
            // Uploads the working copy with overwrite off, so the file at ApplicationFilePath must
            // exist locally. If the call reports NotFound and the root folder does not exist, the
            // root is created and the upload is tried once more; the marker property is then set
            // so lookups can find the file.
            _file = root.CreateFile(ApplicationFilePath, out fileStatus, false);
            if (_file == null)
            {
                if (fileStatus == HttpStatusCode.NotFound && !root.Exist)
                {
                    //create root folder
                    var ps = ProjectShareAPI.CreateRootFolder(_projectId);
                    if (ps != HttpStatusCode.OK && ps != HttpStatusCode.Created)
                        return ps;
                    _file = root.CreateFile(ApplicationFilePath, out fileStatus, false);
                    if (_file == null)
                        return fileStatus;
                }
                else return fileStatus;
            }

            //set the custom property
            _file.SetCustomProperty(PwdiProjectProperty, "");
            _locked = false;
            return HttpStatusCode.OK;
        }

        public HttpStatusCode UpdateLocalCopy()
        {
            if (File == null)
                return HttpStatusCode.NotFound;
            // Downloads into the project temp folder under ProjectFileName, replacing the working
            // copy. DownloadTo retries once with refreshed file data, and a null path from it
            // gives Forbidden.
            var path = File.DownloadTo(_folderRoot, ProjectFileName);
            return path == null ? HttpStatusCode.Forbidden : HttpStatusCode.OK;
        }

        public HttpStatusCode UpdateServerCopy()
        {
            if (File == null)
                return HttpStatusCode.NotFound;
            return File.UpdateFile(ApplicationFilePath);
        }

        public DmsApi.Storage.DmsDocument AsDmsDocument()
        {
            // No DMS document backs a ProjectShare project.
            return null;
        }

        public HttpStatusCode Delete()
        {
            if (File == null)
                return HttpStatusCode.NotFound;
            var ret = File.Delete();
            if (ret == HttpStatusCode.OK)
            {
                // Clearing the cache makes the next File access look up the server again.
                _locked = false;
                _file = null;
                return HttpStatusCode.OK;
            }
            return ret;
        }

        public IFileInformation FileInfo
        {
            get
            {
                // Unlike File, this finds the project file by name and overwrites _file with the
                // result, which may be null.
                var root = ConnectClient.ConnectClient.Instance.GetProjectRoot(_projectId);
                if (root == null)
                    return null;
                _file = root.Files.FirstOrDefault(f =>
                    f.Name == ProjectFileName);
                if (_file != null)
                    return _file.FileInfo;
                return null;
            }
        }
    }
}
