/*
 * Gives callers a local file path and a moniker for a document through IDocumentAccessor.
 * GenericDocumentAccessor wraps values it is handed and owns nothing. A360DocumentAccessor saves a
 * cloud model into a new temp folder through CloudDocCommands.SaveDocumentLocally and removes that
 * folder on Dispose. IsValid tells whether LocalPath can be used.
 */
using PwdiProjectPresentation;
using System;
using System.IO;

namespace ProjectPlugin.Cloud
{
    public interface IDocumentAccessor : IDisposable
    {
        string LocalPath { get; }
        string DocumentMoniker { get; }
        /// <summary>
        /// When false, LocalPath and DocumentMoniker are left null.
        /// </summary>
        bool IsValid { get; }

    }

    /// <summary>
    /// Always valid, and Dispose leaves the file alone, so the caller keeps ownership of it.
    /// </summary>
    class GenericDocumentAccessor : IDocumentAccessor
    {
        public GenericDocumentAccessor(string localpath, string moniker)
        {
            this.LocalPath = localpath;
            this.DocumentMoniker = moniker;
            IsValid = true;
        }

        public string LocalPath { get; private set; }

        public string DocumentMoniker { get; private set; }

        public bool IsValid { get; private set; }

        public void Dispose()
        {
            // Nothing to do
        }
    }


    class A360DocumentAccessor : IDocumentAccessor
    {


        string _temporaryPublishFolder = null;


        public A360DocumentAccessor(PwdiProject.ProjectItem pitem)
        {
            // Items from other repository types return early: no folder is created and IsValid
            // stays false.
            if (pitem.Document.Repository.RepositoryType != PwdiProject.RepositoryType.A360)
                return;
            try
            {

                // The GUID in "N" format gives a 32-hex-digit folder name that is unique per
                // instance.
                this._temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                if (!Directory.Exists(this._temporaryPublishFolder))
                    Directory.CreateDirectory(this._temporaryPublishFolder);

                var localPath = Path.Combine(this._temporaryPublishFolder, ((PwdiProject.NamedObject)pitem).Name);
                if (File.Exists(localPath))
                    File.Delete(localPath);


                // RepositoryId is parsed as a CloudDocId string. On failure the properties stay
                // unset, but the folder remains until Dispose.
                if (CloudDocCommands.SaveDocumentLocally(pitem.Document.RepositoryId, localPath))
                {
                    this.LocalPath = localPath;
                    this.DocumentMoniker = pitem.Document.RepositoryPath;
                    this.IsValid = true;
                }
            }
            catch (Exception e)
            {
                // Exceptions are logged and not rethrown, so construction always completes and
                // IsValid reports the outcome.
                DmsApi.Interfaces.ILogger log = Utils.Dms.Provider;
                log.WriteError(e.Message);
            }
        }

        /// <summary>
        /// Sets Normal attributes on this directory and every subdirectory, and on the files inside
        /// each subdirectory, before the recursive delete.
        /// </summary>
        private static void SetAttributesNormal(DirectoryInfo directory)
        {
            directory.Attributes = FileAttributes.Normal;

            foreach (DirectoryInfo subDirectory in directory.GetDirectories())
            {
                SetAttributesNormal(subDirectory);

                foreach (FileInfo fileToMakeNormal in subDirectory.GetFiles())
                    fileToMakeNormal.Attributes = FileAttributes.Normal;
            }
        }

        /// <summary>
        /// Dispose works on invalid instances too, since each step checks for an unset path. Delete
        /// errors are swallowed so disposal never throws.
        /// </summary>
        public void Dispose()
        {
            if (!string.IsNullOrEmpty(LocalPath) && File.Exists(LocalPath))
                try
                {
                    File.Delete(LocalPath);
                }
                catch
                {

                }

            if (!string.IsNullOrEmpty(this._temporaryPublishFolder) && Directory.Exists(this._temporaryPublishFolder))
                try
                {
                    SetAttributesNormal(new DirectoryInfo(this._temporaryPublishFolder));
                    Directory.Delete(this._temporaryPublishFolder, true);
                }
                catch
                {

                }

        }

        public string LocalPath { get; private set; }

        public string DocumentMoniker { get; private set; }

        public bool IsValid { get; private set; }
    }
}
