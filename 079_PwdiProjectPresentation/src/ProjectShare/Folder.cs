using Bentley.Connect.Client.API.V1;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using System;
using System.Linq;
using System.Net;
using System.IO;
namespace PwdiProjectPresentation.ProjectShare
{
    public class Folder : ProjectShareObject
    {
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
            this.Name = name;
        }

        public override string Path
        {
            get
            {
                if (_psFolder != null)
                    return CombinePathWitnName(ResolveProjectIdToNameInPath(_psFolder.Path));
                return base.Path;
            }
        }

        /// <summary>
        /// Check if a folder exist
        /// </summary>
        public bool Exist
        {
            get
            {
                return ProjectShareAPI.FolderExist(_projectId, IdString);
            }
        }

        /// <summary>
        /// Create a Folder in current folder
        /// </summary>
        /// <param name="name">Folder name</param>
        /// <param name="description">Folder description(optional)</param>
        /// <returns></returns>
        public Folder CreateFolder(string name, string description = null)
        {
            try
            {
                PsFolder newFolder;
                HttpStatusCode createResponse = ProjectShareAPI.CreateFolder(_projectId, name, IdString, out newFolder, description);
                if (createResponse == HttpStatusCode.OK || createResponse == HttpStatusCode.Created)
                {
                    return new Folder(_projectId, ConnectClient, newFolder, this);
                }
                Ump.Provider.WriteError(LocalizedStrings.Folder_CreateFolder_Failed_to_create_the_folder_ + " "
                    + ErrorUtils.ToErrorDescription(createResponse, LocalizedStrings.Folder_CreateFolder_File), true);
                return null;
            }
            catch { }
            Ump.Provider.WriteError($"Failed to create the folder in:{Path}", false);
            return null;
        }

        /// <summary>
        /// Rename a Folder. Use Move, to move to a different parent, Use CreateFolder to create a new Folder in current parent
        /// </summary>
        /// <param name="name">New Folder name</param>
        /// <param name="description">New Folder description</param>
        /// <returns></returns>
        public bool Rename(string name, string description)
        {
            try
            {
                HttpStatusCode createResponse = ProjectShareAPI.RenameFolder(_projectId, name, IdString, description);
                if (createResponse == HttpStatusCode.OK || createResponse == HttpStatusCode.Created)
                {
                    return true;
                }
                Ump.Provider.WriteError(LocalizedStrings.Folder_Rename_Cannot_rename_the_folder_ + " "
                    + ErrorUtils.ToErrorDescription(createResponse, LocalizedStrings.Folder_Rename_Folder), true);
                return false;
            }
            catch { }
            Ump.Provider.WriteError($"Failed to rename the folder:{Path}", false);
            return false;
        }

        /// <summary>
        /// Get the list of Files from current Folder
        /// </summary>
        public System.Collections.Generic.IEnumerable<File> GetFiles(out HttpStatusCode status)
        {
            return ProjectShareAPI.GetFiles(_projectId, IdString, out status).Select(sf => new File(_projectId, ConnectClient, sf, this));
        }
        public System.Collections.Generic.IEnumerable<File> Files
        {
            get
            {
                HttpStatusCode status;
                return GetFiles(out status);
            }
        }
        /// <summary>
        /// Get the list of Folders from current Folder
        /// </summary>
        public System.Collections.Generic.IEnumerable<Folder> GetFolders(out HttpStatusCode status)
        {
            return ProjectShareAPI.GetFolders(_projectId, IdString, out status).Select(sf => new Folder(_projectId, ConnectClient, sf, this));
        }

        public System.Collections.Generic.IEnumerable<Folder> Folders
        {
            get
            {
                HttpStatusCode status;
                return GetFolders(out status);
            }
        }
  

        /// <summary>
        /// Create a file in the local file system in the Folder
        /// by the local path where to find the local file
        /// </summary>
        /// <param name="localPath">File to create from</param>
        /// <param name="status">If error, details</param>
        /// <param name="alowOverwrite">Overwrite the file if exisit</param>
        /// <returns></returns>
        public File CreateFile(string localPath, out HttpStatusCode status, bool alowOverwrite = true)
        {
            return CreateFile(System.IO.Path.GetFileName(localPath), localPath, out status,alowOverwrite);
        }

        /// <summary>
        /// Create a file in the local file system in the Folder
        /// by the local path where to find the local file
        /// </summary>
        /// <param name="name">Name of the file, can be differnet form the source name</param>
        /// <param name="localPath">File to create from</param>
        /// <param name="status">If error, details</param>
        /// <param name="alowOverwrite">Overwrite the file if exisit</param>
        /// <returns></returns>
        public File CreateFile(string name, string localPath, out HttpStatusCode status, bool alowOverwrite = true)
        {
            if (alowOverwrite)
            {
                var exist = Files.FirstOrDefault(file => file.Name == name);
                if (exist != null)
                {
                    if (exist.UpdateFile(localPath) == HttpStatusCode.OK)
                    {
                        status = HttpStatusCode.OK;
                        return exist;
                    }
                }
            }
            PsFile newFile;
            var createResponse = ProjectShareAPI.CreateFile(_projectId, name, IdString, localPath, out newFile);
            if (createResponse == HttpStatusCode.OK || createResponse == HttpStatusCode.Created)
            {
                status = HttpStatusCode.OK;
                return new File(_projectId, ConnectClient, newFile, this);
            }
            Ump.Provider.WriteError(LocalizedStrings.Folder_CreateFile_Cannot_create_document_ + " "
                + ErrorUtils.ToErrorDescription(createResponse, LocalizedStrings.Folder_CreateFile_File), true);
            status = createResponse;
            return null;
        }
    }
}
