using Bentley.Deliverables.Common.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Extensions.DependencyInjection;

namespace Bentley.Deliverables.WebUI.Downloads
{
    public class DocumentDownloadPathStorage : IDisposable, IDocumentDownloadPathStorage
    {
        public Dictionary<Guid, string> TempDirectoryList { get; } = new Dictionary<Guid, string>();
        public Dictionary<Guid, string> TempFileList { get; } = new Dictionary<Guid, string>();

        private readonly ILogger m_logger;

        public DocumentDownloadPathStorage()
        {
            m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<DocumentDownloadPathStorage>>();
        }

        public Guid AddDirectory(string directoryPath)
        {
            Guid id = Guid.NewGuid();
            m_logger.LogTrace($@"DocumentDownloadPathStorage.AddDirectory({directoryPath}) - {id}");
            TempDirectoryList.Add(id, directoryPath);
            return id;
        }

        public bool RemoveDirectory(Guid id)
        {
            m_logger.LogTrace($@"DocumentDownloadPathStorage.RemoveDirectory({id})");
            if (TempDirectoryList.TryGetValue(id, out string dir))
            {
                if (!TryClearDir(dir))
                {
                    // This can happen after cancel - because MSXML can hold on to the file for a while.  We don't have much option (without deep retries)
                    // but to leave orphaned files in the temp dir in this situation.
                    return false;
                }
                TempDirectoryList.Remove(id);
                return true;
            }
            return true;
        }

        public Guid AddFile(string path)
        {
            Guid id = Guid.NewGuid();
            m_logger.LogTrace($@"DocumentDownloadPathStorage.AddFile({path}) - {id}");
            TempFileList.Add(id, path);
            return id;
        }

        public bool RemoveFile(Guid id)
        {
            m_logger.LogTrace($@"DocumentDownloadPathStorage.RemoveFile({id})");
            if (TempFileList.TryGetValue(id, out string path))
            {
                if (!TryClearFile(path))
                {
                    // This can happen after cancel - because MSXML can hold on to the file for a while.  We don't have much option (without deep retries)
                    // but to leave orphaned files in the temp dir in this situation.
                    return false;
                }
                TempFileList.Remove(id);
                return true;
            }
            return true;
        }


        private bool TryClearDir(string dir)
        {
            m_logger.LogTrace($@"DocumentDownloadPathStorage.TryClearDir({dir})");
            try
            {
                if (!Directory.Exists(dir))
                    return true;
                Directory.Delete(dir, true);
                return true;
            }
            catch (Exception) { }
            return false;

        }
        private bool TryClearFile(string path)
        {
            m_logger.LogTrace($@"DocumentDownloadPathStorage.TryClearFile({path})");
            try
            {
                if (!File.Exists(path))
                    return true;
                File.Delete(path);
                return true;
            }
            catch (Exception) { }

            // Ok, so we assume that this failure is *probably* happening
            // because the file is actually still being downloaded into...

            return false;
        }

        #region IDisposable Support
        private bool m_disposedValue = false; // To detect redundant calls

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                foreach (var path in TempFileList)
                {
                    TryClearFile(path.Value);
                }
                             
                foreach (var dir in TempDirectoryList)
                {
                    TryClearDir(dir.Value);
                }

                m_disposedValue = true;
            }
        }

        ~DocumentDownloadPathStorage()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

    public class DocumentDownloading
    {
        public Guid documentId;
        public System.Threading.CancellationTokenSource tokenSource;
        public string downloadedPath;
        public Guid downloadedPathId;
    }
}
