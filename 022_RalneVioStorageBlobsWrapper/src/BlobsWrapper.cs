/*
 * Uploads a local file to a block blob addressed by a URI, and downloads a blob into a folder only
 * when the local copy looks stale. Staleness is judged by the blob's MD5 content hash against the
 * local file's hash, or, when the blob has no hash, by a caller-supplied timestamp against one
 * kept in a sidecar "_stamp" folder.
 */
using Azure.Storage.Blobs.Specialized;
using RalneVio.Storage.Blobs.Wrapper;
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using Azure;

namespace RalneVio.Storage.Blobs.Wrapper
{
    public class BlobsWrapper
    {
        public static void Upload(string accessUri, string filePath)
        {
            var blobClient = new BlockBlobClient(new Uri(accessUri));
            var stream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.None);
            stream.Position = 0;
            using (stream)
            {
                blobClient.Upload(stream);
            }
        }

        public static string TryDownloadTo(string url, string folder, string modifiedTimestamp, string fileName, string name = null)
        {
            using (var client = new WebClient())
            {
                // A non-empty name overrides fileName as the local file name.
                var path = Path.Combine(folder, string.IsNullOrEmpty(name) ? fileName : name);

                bool download = true;

                if(File.Exists(path))
                {
                    var blobClient = new BlockBlobClient(new Uri(url));
                    var prop = blobClient.GetProperties();
                    // The timestamp check runs only when the blob has no hash and a timestamp was
                    // given; otherwise the hashes are compared, and a null blob hash never equals
                    // the computed one, so it downloads.
                    if(prop.Value.ContentHash == null && !string.IsNullOrEmpty(modifiedTimestamp))
                    {
                        var fileTimestamp = GetFileStamp(path);
                        if (fileTimestamp == modifiedTimestamp) download = false;
                    }
                    else if (System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(prop.Value.ContentHash, BlobsWrapper.ComputeHashMd5(path))) download = false;
                }

                if(download)
                {
                    string tempPath = Path.GetTempFileName();

                    client.DownloadFile(url, tempPath);
                    // File.Copy cannot overwrite a read-only target, so the flag set on earlier
                    // runs is cleared first.
                    if (File.Exists(path)) File.SetAttributes(path, File.GetAttributes(path) & ~FileAttributes.ReadOnly);
                    File.Copy(tempPath, path, true);
                    File.Delete(tempPath);

                    SetFileStamp(path, modifiedTimestamp);
                }
                // Applied whether or not a download happened, so the cached file ends up
                // read-only.
                File.SetAttributes(path, File.GetAttributes(path) | FileAttributes.ReadOnly);

                return path;
            }
        }

        /// <summary>
        /// Returns false on any exception instead of throwing, so a failed stamp write does not
        /// fail the download.
        /// </summary>
        static bool SetFileStamp(string path, string timeStamp)
        {
            try
            {
                var stampName = GetFileStampName(path);
                File.WriteAllText(stampName, timeStamp);
            }
            catch (Exception exc)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// For "C:\data\report.csv" this gives "C:\data\_stamp\report.stamp", creating the folder
        /// if needed; the extension is dropped, so names differing only by extension share one
        /// stamp.
        /// </summary>
        static string GetFileStampName(string path)
        {
            var folder = Path.GetDirectoryName(path);
            var name = Path.GetFileNameWithoutExtension(path);
            folder = Path.Combine(folder, "_stamp");
            if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
            folder = Path.Combine(folder, name + ".stamp");
            return folder;
        }
        /// <summary>
        /// Null when the stamp is missing or unreadable, which never equals a non-empty timestamp,
        /// so the file is downloaded.
        /// </summary>
        static string GetFileStamp(string path)
        {
            try
            {
                var stampName = GetFileStampName(path);
                if (File.Exists(stampName))
                    return File.ReadAllText(stampName);
            }
            catch (Exception exc)
            {
            }
            return null;
        }

        static byte[] ComputeHashMd5(string filename)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
            {
                using (var stream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    return md5.ComputeHash(stream);
                }
            }
        }
    }
}
