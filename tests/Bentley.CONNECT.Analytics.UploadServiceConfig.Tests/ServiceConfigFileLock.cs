using System;
using System.IO;
using System.Threading;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    /// <summary>
    /// Holds service.config (where ServiceConfigManager.OpenFile keeps it) for one test across test processes,
    /// and puts back what was there before.
    /// </summary>
    internal sealed class ServiceConfigFileLock : IDisposable
    {
        private readonly string m_lock;
        private readonly string m_saved;

        public ServiceConfigFileLock()
        {
            Path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "Bentley", "Bentley.CONNECT.Analytics.ServiceConfigLib", "service.config");
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Path));
            m_lock = Path + ".testlock";
            for (int i = 0; ; i++)
            {
                try
                {
                    File.Open(m_lock, FileMode.CreateNew).Dispose();
                    break;
                }
                catch (IOException) when (i < 300)
                {
                    // a lock left by a run that was killed is taken over
                    if (File.GetLastWriteTimeUtc(m_lock) < DateTime.UtcNow.AddMinutes(-2))
                        File.Delete(m_lock);
                    Thread.Sleep(100);
                }
            }

            m_saved = File.Exists(Path) ? File.ReadAllText(Path) : null;
            File.Delete(Path);
        }

        public string Path { get; private set; }

        public void Dispose()
        {
            if (m_saved == null) File.Delete(Path); else File.WriteAllText(Path, m_saved);
            File.Delete(m_lock);
        }
    }
}
