using Bentley.Connect.Client.API.V1;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.IO;

namespace PwdiProjectPresentation.ProjectShare
{
    public class File : ProjectShareObject
    {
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
            get
            {
                if (PsFile != null)
                    return CombinePathWitnName(ResolveProjectIdToNameInPath(PsFile.Path));
                return base.Path;
            }
        }

        /// <summary>
        /// Delete the file from the folder
        /// WARNING: This action cannot be undone
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode Delete()
        {
            return ProjectShareAPI.DeleteFile(_projectId, IdString);
        }


        public string Url => PsFile.AccessUrl;





        public IFileInformation FileInfo => PsFile;

        private PsFile PsFile
        {
            get
            {
                if (_psFile == null)
                {
                    _psFile = ProjectShareAPI.GetFile(_projectId, IdString);
                }
                return _psFile;
            }
        }


        public bool Exist
        {
            get
            {
                return ProjectShareAPI.FileExist(_projectId, IdString);
            }
        }



        private static bool AreFilesSameBySize(string fileName1, string fileName2)
        {
            if (!System.IO.File.Exists(fileName1) || !System.IO.File.Exists(fileName2))
                return false;

            var f1 = new System.IO.FileInfo(fileName1);
            var f2 = new System.IO.FileInfo(fileName2);

            return f1.Length == f2.Length;
            
        }

        private static bool AreFilesSame(string fileName1, string fileName2)
        {
            if (!AreFilesSameBySize(fileName1, fileName2))
                return false;
            int file1byte;
            int file2byte;
            using (var fs1 = new FileStream(fileName1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var fs2 = new FileStream(fileName2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                do
                {
                    // Read one byte from each file.
                    file1byte = fs1.ReadByte();
                    file2byte = fs2.ReadByte();
                }
                while ((file1byte == file2byte) && (file1byte != -1));
            }

            // Return the success of the comparison. "file1byte" is 
            // equal to "file2byte" at this point only if the files are 
            // the same.
            return ((file1byte - file2byte) == 0);
        }

        /// <summary>
        /// Download the file to the dir
        /// </summary>
        /// <param name="folder">Local folder</param>
        /// <param name="name">name of the file if we want to replace the name</param>
        /// <returns></returns>
        public string DownloadTo(string folder, string name = null)
        {
            var ret = TryDownloadTo(folder, name);
            if (string.IsNullOrEmpty(ret))
            {
                HttpStatusCode status;
                //The url has been expired, we need to make a new Psfile
                var newFile = ProjectShareAPI.GetFiles(_projectId, Parent.IdString, out status).FirstOrDefault(fi => fi.InstanceId == PsFile.InstanceId);
                if (newFile == null)
                {
                    Ump.Provider.WriteError($"Cannot find the file:{Path}", false);
                    return null;
                }
                _psFile = newFile;
                return TryDownloadTo(folder, name);
            }
            return ret;
        }

        /// <summary>
        /// Sometimes the url to download the file expires. The solution is to refresh the Psfile, get a new one and the a new download path.
        /// We will try with the url we have, and next time we will refresh it all.
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public string TryDownloadTo(string folder, string name = null)
        {
            try
            {
                // Because we can't load Azure.dll directly, we need to wrap these related function into an assembly that isolated in an AppDomain.
                const string domainName = "AzureWrapperDomain";
                const string assemblyName = "RalneVio.Storage.Blobs.Wrapper.dll";
                const string className = "RalneVio.Storage.Blobs.Wrapper.BlobsWrapper";
                const string configName = "RalneVio.Storage.Blobs.Wrapper.dll.config";
                var task = Task.Factory.StartNew(() =>
                {
                    var mgr = new PWAssemblyHosting.PWAppDomainManager();
                    var domain = mgr.Load(domainName, configName);
                    var proxy = mgr.CreateProxy(domain, assemblyName, className);
                    return mgr.Invoke<string>(domain, proxy, "TryDownloadTo", Url, folder, PsFile.ModifiedTimeStamp, Name, name);
                });
                task.Wait();

                return task.Result;
            }
            catch
            {
                Ump.Provider.WriteError($"Failed to download file:{Path}", false);
            }
            return null;
        }

        /// <summary>
        /// Lock the file for future editing
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode Lock()
        {
            return ProjectShareAPI.Lock(_projectId, IdString);
        }

        /// <summary>
        /// Unlock the file 
        /// </summary>
        /// <returns></returns>
        public HttpStatusCode UnLock(long? fileSize = null)
        {
            return ProjectShareAPI.UnLock(_projectId, IdString, fileSize);
        }

        /// <summary>
        /// Update the file content in the server with the same name
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public HttpStatusCode UpdateFile(string filePath)
        {
            return ProjectShareAPI.UpdateFile(_projectId, IdString, filePath);
        }

        /// <summary>
        /// Check if the file is locked by somebody
        /// </summary>
        public bool IsLocked => ProjectShareAPI.IsLocked(_projectId, IdString);

        public bool IsLockedByMe
        {
            get
            {
                var userInfo = ConnectClient.GetUserInformation();
                if (userInfo == null) return false;
                return ProjectShareAPI.LockedBy(_projectId, IdString) == userInfo.UserId.ToString();
            }
        }

        /// <summary>
        /// Getter for the custom property
        /// </summary>
        public List<CustomProperty> GetProperties()
        {
            return PsFile.CustomProperties;
        }

        /// <summary>
        /// Custom property setter. Uses the prewious custom property backup, then set a new value,
        /// sends all custom properties to the server
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public HttpStatusCode SetCustomProperty(string name, string value)
        {
            var customPropertyies = PsFile.CustomProperties;
            var prop = customPropertyies.FirstOrDefault(p => p.Name == name);
            if (prop == null)
            {
                customPropertyies.Add(new CustomProperty { Name = name, Value = value });
            }
            else
            {
                customPropertyies[customPropertyies.IndexOf(prop)].Value = value;
            }
            return ProjectShareAPI.UpdateCustomProperties(_projectId, IdString, customPropertyies);
        }
    }
}
