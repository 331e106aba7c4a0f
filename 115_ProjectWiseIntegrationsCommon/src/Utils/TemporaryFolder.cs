using System;
using System.IO;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// A new empty folder under the user's temporary folder, deleted with its content on Dispose
    /// </summary>
    public sealed class TemporaryFolder : IDisposable
    {
        TemporaryFolder(string path)
        {
            Path = path;
        }

        public string Path { get; private set; }

        public static TemporaryFolder Create()
        {
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName());
            Directory.CreateDirectory(path);
            return new TemporaryFolder(path);
        }

        public void Dispose()
        {
            if (Directory.Exists(Path))
            {
                foreach (string file in Directory.GetFiles(Path, "*", SearchOption.AllDirectories)) File.SetAttributes(file, FileAttributes.Normal);
                Directory.Delete(Path, true);
            }
        }
    }
}
