/*
 * Manages a folder under the system temp path and hands out file paths in it that clash neither
 * with paths already issued nor with existing files. Create with a name gives a shared folder
 * "pwdm_<name>" whose issued-name set lives in a static map and is reused by every instance on
 * that folder. Create without a name gives a private GUID-named folder that Dispose or the
 * finalizer deletes. Each candidate path is reserved in the set under a lock. On a clash, " (n)"
 * is appended from a per-instance counter, for up to 50 tries.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class TemporaryDirectory : IDisposable
    {
        /// <summary>
        /// Keyed by full folder path and guarded by locking the map itself. Nothing here removes
        /// entries, so a shared folder keeps its issued names for the life of the process.
        /// </summary>
        private static Dictionary<string, HashSet<string>> s_generatedFileNamesByFolder =
                new Dictionary<string, HashSet<string>>();

        private string m_tempFolder;
        private bool m_isSharedFolder;
        private HashSet<string> m_generatedFileNames;
        private int m_nextFileIndex;
        private bool m_isDisposed;

        #region Initialization

        private TemporaryDirectory() { }

        private void Initialize(string preferredName, bool isSharedFolder)
        {
            m_isSharedFolder = isSharedFolder;

            m_tempFolder = Path.Combine(Path.GetTempPath(), "pwdm_" + preferredName);

            if (!isSharedFolder)
            {
                // Case-insensitive, so "A.txt" and "a.txt" count as the same issued name.
                m_generatedFileNames = new HashSet<string>(StringComparer.InvariantCultureIgnoreCase);
                if (!Directory.Exists(m_tempFolder))
                    Directory.CreateDirectory(m_tempFolder);
            }
            else
            {
                lock (s_generatedFileNamesByFolder)
                {
                    // The flag starts as whether the folder exists, and the folder is created
                    // below only when the flag ends false.
                    bool needToCreateFolder = Directory.Exists(m_tempFolder);
                    if (!s_generatedFileNamesByFolder.TryGetValue(m_tempFolder, out m_generatedFileNames))
                    {
                        s_generatedFileNamesByFolder[m_tempFolder] = m_generatedFileNames =
                                new HashSet<string>(StringComparer.InvariantCultureIgnoreCase);
                        // On the first use of an existing folder in this process, leftovers are
                        // wiped. If the delete succeeds the flag becomes false and the folder is
                        // recreated empty; if it throws IOException the flag stays true and the
                        // old folder is reused as is.
                        if (needToCreateFolder)
                            needToCreateFolder = !RemoveDirectory(m_tempFolder);
                    }

                    if (!needToCreateFolder)
                        Directory.CreateDirectory(m_tempFolder);
                }
            }
        }

        public static TemporaryDirectory Create(string preferredName = null)
        {
            var instance = new TemporaryDirectory();
            // A given name means a shared folder; otherwise a 32-hex-digit GUID name makes the
            // folder private.
            instance.Initialize(preferredName ?? Guid.NewGuid().ToString("N"), preferredName != null);
            return instance;
        }

        #endregion

        #region Unique Name Generation

        public string GenerateUniqueFilePath(string name, bool overwrite = false)
        {
            string candidate = Path.Combine(m_tempFolder, name);
            // Overwrite skips the availability check but still reserves the path, so later
            // non-overwrite requests for the same name get a numbered variant.
            if (overwrite)
            {
                lock (m_generatedFileNames)
                    m_generatedFileNames.Add(candidate);
                return candidate;
            }

            if (IsNameAvailable(candidate))
                return candidate;

            return GenerateUniqueFilePath(name, 50);
        }

        private bool IsNameAvailable(string filePath)
        {
            lock (m_generatedFileNames)
            {
                // A path is reserved even when it already exists on disk, so it is never offered
                // again.
                if (m_generatedFileNames.Contains(filePath))
                    return false;

                m_generatedFileNames.Add(filePath);
            }

            return !File.Exists(filePath);
        }

        private string GenerateUniqueFilePath(string name, int retryCount)
        {
            while (retryCount-- > 0)
            {
                // Counter is per instance, so two instances on one shared folder can pick the same
                // index; the shared set then rejects the second and it moves to its next index.
                int index = Interlocked.Increment(ref m_nextFileIndex);

                // Collapses each run of the listed characters, underscore included, into one
                // underscore. For example, "a:b/c.txt" with index 1 becomes "a_b_c (1).txt".
                string validName = Regex.Replace(name, @"([\\~#%&*{}/:<>?|\""_])+", "_");
                validName = string.Format("{0} ({1}){2}", Path.GetFileNameWithoutExtension(validName), index, Path.GetExtension(validName));

                string candidate = Path.Combine(m_tempFolder, validName);
                if (IsNameAvailable(candidate))
                    return candidate;
            }

            // Raised after 50 rejected candidates.
            throw new IOException();
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Shared folders stay on disk, and only private ones are deleted recursively. Nulling the
        /// path makes later GenerateUniqueFilePath calls fail in Path.Combine.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!m_isDisposed)
            {
                if (!m_isSharedFolder)
                    RemoveDirectory(m_tempFolder);
                m_tempFolder = null;


                m_isDisposed = true;
            }
        }

        /// <summary>
        /// Returns true for a null path or a successful delete, and false only when the delete
        /// throws IOException; other exceptions propagate.
        /// </summary>
        private bool RemoveDirectory(string tempFolder)
        {
            if (tempFolder == null)
                return true;
            try
            {
                Directory.Delete(tempFolder, true);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
        }

        ~TemporaryDirectory()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: false);
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            // The folder is already handled, so the finalizer must not run the cleanup again.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
