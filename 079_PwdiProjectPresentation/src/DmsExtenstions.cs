using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Bentley.Connect.Client.API;
using DmsApi;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentationDms;
using ShareFile=PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation
{
    public static class DmsExtenstions
    {
        public static string GetFileName(this string moniker)
        {
            var a = moniker.LastIndexOf(@"\", StringComparison.Ordinal) + 1;
            var l = moniker.IndexOf("?", StringComparison.Ordinal) < 0
                        ? moniker.Length - a
                        : moniker.IndexOf("?", StringComparison.Ordinal) - a;
            return moniker.Substring(a, l);
        }

        public static string GetVersionName(this string odmaid)
        {
            var lv = Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
            var v = Dms.Provider.DocumentInfo.GetVersion(odmaid);
            if (lv == v) return "";
            if (string.IsNullOrEmpty(v)) return "Initial";
            return v;
        }

        public static string GetMonikerWithoutVersion(this string moniker)
        {
            var a = moniker.LastIndexOf("?", StringComparison.Ordinal);
            if (-1 == a) return moniker;
            return moniker.Substring(0, a);
        }

        public static string GetProjectSharePath(this string path)
        {
            var i = path.IndexOf("/");
            return (LocalizedStrings.ProjectWiseShare
                    + "/" + LocalizedStrings.Home
                    + (i == -1 ? "/" : path.Substring(i))).Replace("/", "\\");
        }

        public static string GetVersionSuffix(this string odmaid)
        {
            var s = odmaid.GetVersionName();
            if (!string.IsNullOrEmpty(s)) return string.Format(" ({0})", s);
            return string.Empty;
        }

        public static Folder GetFolder(this ProjectFolder pi)
        {
            if (pi.MappedRepositoryFolder == null
                || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW) return null;
            return new Folder(pi.MappedRepositoryFolder.RepositoryId, Dms.Provider);
        }

        public static ProjectShare.Folder GetShareFolder(this ProjectFolder pi)
        {
            if (pi.MappedRepositoryFolder == null
                || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare) return null;
            return ConnectClient.ConnectClient.Instance
                                .GetParticularProjectFolder(pi.Project.ConnectProjectId,
                                                            pi.MappedRepositoryFolder.RepositoryId);
        }

        public static string GetPwFolderOdmaid(this ProjectFolder pi)
        {
            if (pi.MappedRepositoryFolder == null
                || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW) return null;
            return pi.MappedRepositoryFolder.RepositoryId;
        }

        public static string GetLocalFolder(this ProjectFolder f)
        {
            if (f.MappedRepositoryFolder != null
                && f.MappedRepositoryFolder.RepositoryId != null
                && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
                return f.MappedRepositoryFolder.RepositoryId;
            return null;
        }

        public static string GetPresentationPath(this ProjectFolder pi)
        {
            var l = pi.PresentationPath;
            l.Add(pi);
            return LocalizedStrings.Project + " " + pi.Project.Name + ": " + l.Select(f => f.Name).Aggregate((current, next) => current + @"\" + next);
        }

        /// <summary>
        /// Project share operation locally as downloaded copy
        /// </summary>
        private static string GetProjectShareCachePath(string folderId)
        {
            var p = Path.Combine(Path.GetTempPath(), "ProjectShare");
            if (!Directory.Exists(p))
                Directory.CreateDirectory(p);

            var p2 = Path.Combine(p, folderId);

            if (!Directory.Exists(p2))
                Directory.CreateDirectory(p2);

            p2 += @"\";
            return p2;
        }

        public static string GetLocalPath(this ProjectFolder f, bool checkExistance = true)
        {
            if (f.MappedRepositoryFolder == null ||
                f.MappedRepositoryFolder.RepositoryId == null) return null;

            if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local) return f.MappedRepositoryFolder.RepositoryId;

            if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
            {
                var c = Dms.Provider.GetConnectionByFolder(f.MappedRepositoryFolder.RepositoryId);

                if (c == null) return null;

                if (!c.IsLoggedIn)
                    c.Login();

                if (!c.IsLoggedIn) return null;

                var fi = new Folder(f.MappedRepositoryFolder.RepositoryId, Dms.Provider);
                if (string.IsNullOrEmpty(fi.Name)) return null;
                return fi.WorkdirPath;
            }

            if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
            {
                try
                {
                    var folder = ConnectClient.ConnectClient.Instance
                                              .GetParticularProjectFolder(f.Project.ConnectProjectId,
                                                                          f.MappedRepositoryFolder.RepositoryId);
                    if (folder == null) return null;

                    if (checkExistance && !folder.Exist) return null;

                    //use utility per project sharedocuments folder
                    return GetProjectShareCachePath(f.MappedRepositoryFolder.RepositoryId);
                }
                catch
                {
                    Ump.Provider.WriteError("Cannot resolve project share folder", false);
                }
            }
            return null;
        }

        public static string GetLocalPath(this ProjectItem pi, bool updateLocalCopy = true)
        {
            var path = "";

            if (pi.Document == null) return path;

            if (pi.Document.Repository.RepositoryType == RepositoryType.PW)
            {
                IConnection conn = null;

                //Performance optimization, do not use DMS when DMS is not loged in.
                try
                {
                    conn = Dms.Provider.GetConnectionByDocument(pi.Document.RepositoryId);
                }
                catch
                {}

                if (conn == null
                    || !conn.IsLoggedIn
                    || Dms.Provider.ActiveConnection == null
                    || Dms.Provider.ActiveConnection.Datasource != conn.Datasource)
                {
                    if (updateLocalCopy == false) return "";

                    if (conn != null && !conn.IsLoggedIn)
                        if (!conn.Login())
                            return "";

                    var sync = true;
                    if (Dms.Provider.Document.Open(pi.Document.RepositoryId, OpenDocumentMode.Browse, out path, out sync))
                        return path;
                }

                if (updateLocalCopy)
                {
                    if (!Dms.Provider.Document.UpdateLocalCopy(pi.Document.RepositoryId, UpdateDocumentFlags.DoNotForceRefresh, out path))
                    {
                        var sync = true;
                        if (Dms.Provider.Document.Open(pi.Document.RepositoryId, OpenDocumentMode.ReadWrite, out path, out sync)) return path;
                    }
                }
                else
                {
                    path = Dms.Provider.PathFromOdmaId(pi.Document.RepositoryId);
                }
            }
            else if (pi.Document.Repository.RepositoryType == RepositoryType.Local)
            {
                path = pi.Document.RepositoryPath;
            }
            else if (pi.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
            {
                var folder = ConnectClient.ConnectClient.Instance
                                          .GetParticularProjectFolder(pi.ParentFolder.Project.ConnectProjectId,
                                                                      pi.Document.ParentRepositoryId);
                if (folder == null) return "";

                var folderPath = GetLocalPath(pi.ParentFolder, false);

                if (string.IsNullOrEmpty(folderPath))
                {
                    if (!folder.Exist) return "";

                    var files = folder.Files;
                    var file = files.FirstOrDefault(f => f.IdString == pi.Document.RepositoryId);

                    if (file == null)
                    {
                        Ump.Provider.WriteWarning(string.Format("Cannot resolve the file by Id for '{0}'", pi.Name), false);
                        //try to handle path issue because of ProjectShare limitations on used symbols
                        file = files.FirstOrDefault(f => f.Name == pi.Document.OriginalName);
                        if (file == null) return "";
                    }

                    try
                    {
                        folderPath = GetProjectShareCachePath(pi.Document.ParentRepositoryId);
                    }
                    catch (Exception ex)
                    {
                        return "";
                    }

                    path = file.DownloadTo(folderPath, null);

                    if (System.IO.File.Exists(path))
                        return path;

                    return "";
                }
                
                path = Path.Combine(folderPath, pi.Name);

                if (updateLocalCopy)
                {
                    var files = folder.Files;
                    var file = files.FirstOrDefault(f => f.IdString == pi.Document.RepositoryId);

                    if (file == null)
                    {
                        Ump.Provider.WriteWarning(string.Format("Cannot resolve the file by Id for '{0}'", pi.Name), false);
                        //try to handle path issue because of ProjectShare limitations on used symbols
                        file = files.FirstOrDefault(f => f.Name == pi.Document.OriginalName);
                        if (file == null) return "";
                    }

                    path = file.DownloadTo(folderPath, null);
                }

            }
            if (!System.IO.File.Exists(path))
                path = "";
            return path;
        }

        #region Import. Methods for publishing to a folder

        /// <summary>
        /// Import file in folder. Import it as a plain document, no versions is created.
        /// </summary>
        /// <param name="f">Folder to import file</param>
        /// <param name="sourceFileName">Path name of a file to import</param>
        /// <returns>Imported file odmaid or empty string if error occured</returns>
        public static string ImportFile(this Folder f, string sourceFileName, bool unlock = true)
        {
            var imported = Path.GetFileName(sourceFileName);
            var res = Dms.Provider.Document.Create(f, imported, ref imported, imported);
            if (string.IsNullOrEmpty(res)) return "";

            try
            {            
                if (Path.GetFullPath(imported).ToLower() != Path.GetFullPath(sourceFileName).ToLower())
                    System.IO.File.Copy(sourceFileName, imported, true);
            }
            catch
            {
                Ump.Provider.WriteError(string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_overwrite_the_existing_document_while_import_for__0,
                                                      imported), true);
            }
            if (unlock)
                Dms.Provider.Document.UnLock(res, true);

            return res;
        }

        /// <summary>
        /// Set the initial workflow state for document if required
        /// </summary>
        /// <param name="f"></param>
        /// <param name="documentOdmaid"></param>
        private static void SetInitialWorkflowState(this Folder f, string documentOdmaid)
        {
            var workflows = Dms.Provider.ActiveConnection.Workflows;
            var folderWorkflow = Dms.Provider.Workflow.GetFolderWorkflow(f.OdmaId, workflows);

            // skip documents that don't have workflow set
            if (folderWorkflow == null) return;

            var states = Dms.Provider.Workflow.GetWorkflowStates(folderWorkflow);

            if (!states.Any()) return;

            var docWorkflowState = Dms.Provider.Workflow.GetDocumentWorkflowState(documentOdmaid, states);
            if (docWorkflowState != null && docWorkflowState.Id != states[0].Id)
            {
                Dms.Provider.Workflow.SetDocumentState(documentOdmaid, states[0], "");
            }
        }

        /// <summary>
        /// Import file in folder. Create a version if file already exist.
        /// </summary>
        /// <param name="f">folder to import file</param>
        /// <param name="sourceFileName">Path name of a file to import</param>
        /// <param name="versionCreated">Odmaid of a created version</param>
        /// <param name="allowCreateVersion">true if application allow to create a version</param>
        /// <returns>Id if operation is finished successfully, null if error occured</returns>
        public static string ImportFileCreateVersion(this Folder f, string sourceFileName, 
                                                     out string versionCreated,
                                                     bool allowCreateVersion, bool unlock = true, string versionName = null)
        {
            using (new ScopesLogger())
            {
                var currentDocument = f.FindDocument(Path.GetFileName(sourceFileName));
                versionCreated = null;

                if (string.IsNullOrEmpty(currentDocument))
                {
                    currentDocument = ImportFile(f, sourceFileName, unlock);
                    SetInitialWorkflowState(f, currentDocument);
                }
                else
                {
                    var tempLocalPath = Path.GetTempFileName();
                    System.IO.File.Delete(tempLocalPath);
                    var dmsLocalPath = Dms.Provider.PathFromOdmaId(currentDocument);
                    var moved = false;

                    if (Path.GetFullPath(sourceFileName).ToLower() != Path.GetFullPath(dmsLocalPath).ToLower())
                    {
                        System.IO.File.Copy(sourceFileName, tempLocalPath);
                        sourceFileName = dmsLocalPath;
                    }
                    else
                    {
                        try
                        {
                            System.IO.File.Move(sourceFileName, tempLocalPath);
                            moved = true;
                        }
                        catch
                        {
                            Dms.Provider.WriteError("Cannot move the file to temporary location, using copy instead");
                            try
                            {
                                System.IO.File.Copy(sourceFileName, tempLocalPath);
                            }catch
                            {
                                Dms.Provider.WriteError("Cannot copy the file to temporary location, using copy instead");
                            }
                        }
                    }                
                    Dms.Provider.Document.Purge(currentDocument);

                    if (!Dms.Provider.Document.Lock(currentDocument))
                    {
                        Ump.Provider.WriteError(
                            string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Cannot_lock_existing_document_while_import_for__0,
                                          sourceFileName), true);
                        if (moved) RestoreMovedFile(tempLocalPath, sourceFileName);
                        return null;
                    }

                    if (allowCreateVersion)
                    {
                        var v = Dms.Provider.Document.CreateVersion(currentDocument, string.IsNullOrEmpty(versionName) ? null : versionName);

                        if (string.IsNullOrEmpty(v))
                        {
                            Ump.Provider.WriteError(
                                string.Format(
                                    LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_create_version_while_import_for__0,
                                    sourceFileName), true);
                            Dms.Provider.Document.UnLock(currentDocument, true);
                            if (moved) RestoreMovedFile(tempLocalPath, sourceFileName);
                            return null;
                        }

                        versionCreated = v;
                    }
                    try
                    {
                        System.IO.File.Delete(sourceFileName);
                        System.IO.File.Move(tempLocalPath, sourceFileName);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(
                            string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_overwrite_the_existing_document_while_import_for__0,
                                          sourceFileName), true);
                    }

                    SetInitialWorkflowState(f, currentDocument);

                    if (unlock) Dms.Provider.Document.UnLock(currentDocument, true);
                }
                return currentDocument;
            }
        }

        private static void RestoreMovedFile(string tempLocalPath, string sourceFileName)
        {
            try
            {
                if (!System.IO.File.Exists(sourceFileName))
                    System.IO.File.Move(tempLocalPath, sourceFileName);
            }
            catch
            {
                Dms.Provider.WriteError("Cannot move the file back from temporary location");
            }
        }

        /// <summary>
        /// Imports file in to PW folder without user/application dialogs.
        /// If overwrite dialog parameters is set to false and target file should be executed, the operation is cancelled.
        /// Only overwriting operation is performed with user acception.
        /// </summary>
        /// <param name="pf">ProjectFolder project folder</param>
        /// <param name="sourceFileName">filepath of source file</param>
        /// <param name="versionCreated">if version been created, then the versionId is returned in this parameter, otherwise null</param>
        /// <param name="dialogParams">dialog parameters which are transmitted for possible user dialgs or saved from user dialog for the next operations</param>
        /// <param name="unlock">should document be unlocked after overwriting</param>
        /// <param name="versionName">name of version</param>
        /// <returns>document id, or null in case of failure</returns>
        public static string PublishFile(this ProjectFolder pf, string sourceFileName, out string versionCreated, 
                                         ref FileOperationDialogParams dialogParams,
                                          bool unlock = true, string versionName = null)
        {
            versionCreated = null;

            if (pf.MappedRepositoryFolder == null
                || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW) return null;

            Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));

            bool? createVersion;

            pf.GetOverWriteOptions(sourceFileName, out createVersion, ref dialogParams);
            if (!createVersion.HasValue)
                return null;

            return pf.GetFolder().ImportFileCreateVersion(sourceFileName, out versionCreated, 
                                                            createVersion.Value, unlock, versionName);
        }

        /// <summary>
        /// Imports file in to ProjectShare folder without user/application dialogs.
        /// If overwrite dialog parameters is set to false and target file should be executed, the operation is cancelled.
        /// Only overwriting operation is performed with user acception.
        /// </summary>
        /// <param name="pf">ProjectFolder project folder</param>
        /// <param name="sourceFileName">filepath of source file</param>
        /// <param name="dialogParams">dialog parameters which are transmitted for possible user dialgs or saved from user dialog for the next operations</param>
        /// <returns>File object which represents the file in ProjectShare or null if operation cannot be performed</returns>
        public static ShareFile PublishFileToShare(this ProjectFolder pf, string sourceFileName, ref FileOperationDialogParams dialogParams)
        {
            if (pf.MappedRepositoryFolder == null
                || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare) return null;

            Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));

            if (pf.GetShareFolder() == null)
                return null;

            bool? createVersion;

            pf.GetOverWriteOptions(sourceFileName, out createVersion, ref dialogParams);
            if (!createVersion.HasValue)
                return null;

            HttpStatusCode status;
            return pf.GetShareFolder().CreateFile(sourceFileName, out status, !createVersion.Value);
        }

        /// <summary>
        /// Publish a file in DMS system.
        /// </summary>
        /// <param name="pf">ProjectFolder project folder</param>
        /// <param name="sourceFileName">filepath of source file</param>
        /// <param name="versionCreated">if version been created, veriosn name should be returned in this argument. If no version is created, this argument value is null</param>
        /// <param name="createVersion">if should attempt to create a version if file is already exits</param>
        /// <param name="unlock">use true to unlock a file after overwrite</param>
        /// <returns>document id</returns>
        public static string PublishFile(this ProjectFolder pf, string sourceFileName, out string versionCreated, 
                                            bool createVersion, bool unlock = true, string versionName = null)
        {
            if (pf.MappedRepositoryFolder == null
                || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
            {
                versionCreated = null;
                return null;
            }

            Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));

            return pf.GetFolder().ImportFileCreateVersion(sourceFileName, out versionCreated, 
                                                            createVersion, unlock, versionName);
        }

        /// <summary>
        /// Publish file to project share on connect.
        /// </summary>
        /// <param name="pf">ProjectFolder project folder (destination folder)</param>
        /// <param name="sourceFileName">filepath/name of source file</param>
        /// <param name="createVersion">use true to overwrite the existing file (has same name)</param>
        /// <returns>File object which represents the file in ProjectShare, or null if operation cannot be performed</returns>
        public static ShareFile PublishFileToShare(this ProjectFolder pf, string sourceFileName, bool createVersion)
        {
            if (pf.MappedRepositoryFolder == null
                || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare) return null;

            Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));

            var f = pf.GetShareFolder();
            if (f == null) return null;

            HttpStatusCode status;
            return f.CreateFile(sourceFileName, out status, !createVersion);
        }

        /// <summary>
        /// Imports file in to folder, performing the file overwrite optioning and operations if file is already exist
        /// </summary>
        /// <param name="pf">ProjectFolder project folder (import destination)</param>
        /// <param name="sourceFileName">filepath of source file</param>
        /// <param name="dialogParams">dialog parameters which are transmitted for possible user dialgs or saved from user dialog for the next operations</param>
        /// <returns>Full path of the published file</returns>
        public static string PublishFileToLocal(this ProjectFolder pf, string sourceFileName, ref FileOperationDialogParams dialogParams)
        {
            if (pf.MappedRepositoryFolder == null
                || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Local) return null;

            Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));

            if (string.IsNullOrEmpty(pf.GetLocalPath())) return null;

            if (!pf.GetOverWriteOptions(sourceFileName,
                    out bool?
                    _,
                    ref dialogParams
                    ))
                return null;

            try
            {
                var destinationFileName = Path.Combine(pf.LinkedPath, Path.GetFileName(sourceFileName));

                if (Path.GetFullPath(sourceFileName).ToLower() != Path.GetFullPath(destinationFileName).ToLower())
                    System.IO.File.Copy(sourceFileName, destinationFileName, dialogParams.lastFileOperation == FileOperation.Overwrite);

                return destinationFileName;
            }
            catch (Exception ex)
            {
                Dms.Provider.WriteDebug(string.Format("#Publishing: file is not published - {1} ({0})", sourceFileName,
                                                      ex.Message));
            }

            return null;
        }
        #endregion

        /// <summary>
        /// Validate and test if file is already exists in the folder
        /// </summary>
        /// <param name="pf">Project folder object to import/publish in</param>
        /// <param name="fileName">filepath or filename</param>
        /// <param name="invalidFolder">returns true when invalid folder type been detected</param>
        /// <returns>True if file exist, false otherwise</returns>
        private static bool CheckFileExists(this ProjectFolder pf, string fileName, out bool invalidFolder)
        {
            invalidFolder = true;
            if (pf.MappedRepositoryFolder == null) return false;
            if (pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
            {
                var f = pf.GetShareFolder();

                if (f == null) return false;
                invalidFolder = false;

                foreach (var sf in f.Files)
                {
                    if (sf.Name.ToLower() == Path.GetFileName(fileName).ToLower())
                        return true;
                }
            }
            else if (pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
            {
                var f = pf.GetFolder();

                if (f == null) return false;
                invalidFolder = false;

                foreach (var sf in f.Documents)
                {
                    if (sf.FileName.ToLower() == Path.GetFileName(fileName).ToLower()
                        && Dms.Provider.IsExistOnDms(sf.WorkDirFilePath))
                        return true;
                }
            }
            else
            {
                if (pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
                {
                    if (string.IsNullOrEmpty(fileName)) return false;
                    var path = pf.GetLocalPath();
                    if (string.IsNullOrEmpty(path)) return false;
                    invalidFolder = false;
                    return System.IO.File.Exists(Path.Combine(path, Path.GetFileName(fileName)));
                }
            }

            return false;
        }

        /// <summary>
        /// Handle the 'overwrite', yes/cancel
        /// </summary>
        /// <param name="pf">Project folder object to import/publish in</param>
        /// <param name="filePath">Source file path (not contains destination file name)</param>
        /// <param name="createVersion">null - cancel, false - skip,  true - create version</param>
        /// <param name="dialogParams">settings of operations (don't ask again, target file name, last overwrite operation)</param>
        /// <returns>false if operation cancelled</returns>
        public static bool GetOverWriteOptions(this ProjectFolder pf, string filePath,
            out bool? createVersion, ref FileOperationDialogParams dialogParams)
        {
            createVersion = false;

            // skip dialog if file not exists
            if (!pf.CheckFileExists(filePath, out var invalidFolder))
            {
                if (invalidFolder)
                {
                    createVersion = null;
                }

                // proceed operation if file not exist
                return true;
            }

            // optionally show the operation menu
            if (dialogParams.askAgainIfExists)
            {
                var d = new FileOperationDialog();
                d.ShowCreateVersion = pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW ||
                                      pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare;
                d.fileName = Path.GetFileName(filePath);
                d.dialogParams = dialogParams;
                d.ShowDialog();
                dialogParams = d.dialogParams;
            }

            switch (dialogParams.lastFileOperation)
            {
                case FileOperation.Cancel:
                    createVersion = null;
                    return false;
                case FileOperation.Skip:
                    createVersion = null;
                    return true;
                case FileOperation.CreateVersion:
                    createVersion = true;
                    return true;
                default:
                    createVersion = false;
                    return true;
            }
        }

        /// <summary>
        /// When creating a document in project share with name of existing document, then fetch the version like (2) or (3) to assing the new name
        /// Used to fix bug AI-821
        /// </summary>
        public static string GetNextAvaliableNameOnShare(this ProjectFolder pf, string initialFileName)
        {
            if (pf.MappedRepositoryFolder == null) return null;
            if (pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare) return null;
            var f = pf.GetShareFolder();
            if (f == null) return null;

            var filenameWithoutExt = Path.GetFileNameWithoutExtension(initialFileName);
            var filesWithSameName = f.Files.Where(f1 => f1.Name.StartsWith(filenameWithoutExt)).ToList();
            if (!filesWithSameName.Any())
                return initialFileName;

            var filenameExt = Path.GetExtension(initialFileName);
            var fileWithSameName = filesWithSameName.FirstOrDefault(f1 => f1.Name == filenameWithoutExt + filenameExt);
            if ( fileWithSameName == null)
                return initialFileName;

            var initialDir = Path.GetDirectoryName(initialFileName);

            // should be not more than 15-20 files in folder (this folder is for publishing)
            for (int i = 1; i < 1000; i++)
            {
                var nameToProbe = filenameWithoutExt + "(" + i + ")" + filenameExt;
                if (filesWithSameName.FirstOrDefault(f1 => f1.Name == nameToProbe) == null)
                    return Path.Combine(initialDir, nameToProbe);
            }
            
            return initialFileName;
        }

        // ReSharper disable once InconsistentNaming
        /// <param name="f">folder object</param>
        /// <param name="filename">search by full filepath or by just file name</param>
        /// <returns>null if document not found, odmaid if found</returns>
        public static string FindDocument(this Folder f, string filename)
        {
            var r = Dms.Provider.Folder.FindDocument(f.OdmaId, filename);

            if (r.Count == 0) return null;
            if (r.Count == 1) return r[0];

            foreach (var s in r)
                if (!s.IsVersion()) return s;

            return null;
        }

        // ReSharper disable once InconsistentNaming
        public static bool IsVersion(this string odmaid)
        {
            var lv = Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
            var v = Dms.Provider.DocumentInfo.GetVersion(odmaid);
            return lv != v;
        }

        public static bool IsAssociatedWithConnect(this Project project)
        {
            return !string.IsNullOrEmpty(project.ConnectProjectId);
        }

        public static bool LooksLikeDmsPath(this string sPath)
        {
            var dmsPathRegEx = new Regex(@"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$", RegexOptions.IgnoreCase);
            return dmsPathRegEx.IsMatch(sPath);
        }

        public static bool LooksLikeDmsVersionPath(this string sPath)
        {
            var dmsVersionPathRegEx = new Regex(@"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})\\[^\\]+$", RegexOptions.IgnoreCase);
            return dmsVersionPathRegEx.IsMatch(sPath);
        }

        public static bool IsRevitServerItem(this ProjectItem pi)
        {
            return pi.Document != null && pi.Document.Repository.RepositoryType == RepositoryType.RevitServer;
        }

        public static string GetNetworkPathFromMappedDrivePath(this string mappedDrivePath)
        {
            try
            {
                if (mappedDrivePath == null)
                {
                    return mappedDrivePath;
                }

                if (mappedDrivePath.StartsWith(@"\\"))
                {
                    return mappedDrivePath;
                }

                mappedDrivePath = Path.GetFullPath(mappedDrivePath);

                string root = Path.GetPathRoot(mappedDrivePath);

                if (mappedDrivePath.Length < root.Length)
                {
                    return mappedDrivePath;
                }

                string mappedDrivePathTail = mappedDrivePath.Substring(root.Length);

                if (root.Length < 2 || root[1] != ':')
                {
                    return mappedDrivePath;
                }

                string mappedDriveLetter = root.TrimEnd('\\').TrimEnd('/');

                StringBuilder sb = new StringBuilder(256);

                int size = sb.Capacity;
                if (NativeMethods.WNetGetConnection(mappedDriveLetter, sb, ref size) != 0)
                {
                    return mappedDrivePath;
                }

                return Path.Combine(sb.ToString(), mappedDrivePathTail);
            }
            catch
            {
                Dms.Provider.WriteError("Error while path resolution for:" + mappedDrivePath);
            }

            return mappedDrivePath;
        }

        public static string GetUserErrorMessage(this ConnectClientAPIException ex)
        {
            var key = @"""errorMessage"":""";
            var startIndex = ex.Detail.IndexOf(key);
            if (-1 == startIndex) return ex.Message;

            startIndex += key.Length;
            var endIndex = ex.Detail.IndexOf(@"""", startIndex);
            if (-1 == endIndex) return ex.Message;

            return ex.Detail.Substring(startIndex, endIndex - startIndex);
        }
    }
}
