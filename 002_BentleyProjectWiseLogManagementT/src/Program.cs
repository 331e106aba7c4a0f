using System;
using System.IO;
using System.Collections.Generic;

using System.IO.Compression;

using System.Windows.Forms;

namespace Bentley.ProjectWise.LogManagementTool
{
    class ZipUtils
    {
        /// <summary>
        /// Compresses all the files contained in the selectedFiles collection into a zip file specified in the zipFilePath. If the zip file
        /// already exists it is backed up or replaced. Information about the datetime stamp for each log file is also retained. </summary>
        /// <param name="selectedFiles"> Paths of all the files to compress </param>
        /// <param name="zipFilePath"> Path of the zip file to create </param>
        /// <param name="shouldBackup"> Whether an existing zip file is kept as a backup </param>
        public static void CompressLogsIntoZip(List<string> selectedFiles, string zipFilePath, bool shouldBackup = false)
        {
            string dirToCompress = Path.Combine(Path.GetTempPath(), Properties.Settings.Default.TempFolder);

            // Clean up files from previously failed zip archive attempts
            if (Directory.Exists(dirToCompress))
            {
                Directory.Delete(dirToCompress, true);
            }
            Directory.CreateDirectory(dirToCompress);

            /* If the zip file exists backup it and set it for overwriting */
            if (File.Exists(zipFilePath))
            {
                if (shouldBackup)
                {
                    File.Move(zipFilePath, zipFilePath.Substring(0, zipFilePath.Length - 4) + "_BACKUP_" + File.GetLastAccessTime(zipFilePath).ToString("yyyyMMddHHmmssffff") + ".zip");
                }
                else
                {
                    File.Delete(zipFilePath);
                }
            }

            foreach (String strFilePath in selectedFiles)
            {
                if (File.Exists(strFilePath))
                {
                    if (!File.Exists(zipFilePath))
                    {
                        // Create and open a new ZIP file
                        using (ZipArchive aZip = System.IO.Compression.ZipFile.Open(zipFilePath, ZipArchiveMode.Create))
                        {
                            AddEntryForFile(aZip, strFilePath, dirToCompress);
                        }
                    }
                    else       // A ZIP File exists
                    {
                        // Opens an existing zip file for updating
                        using (ZipArchive aZip = System.IO.Compression.ZipFile.Open(zipFilePath, ZipArchiveMode.Update))
                        {
                            AddEntryForFile(aZip, strFilePath, dirToCompress);
                        }
                    }
                }
            }
            
            // Clean up remaining files if any
            if (Directory.Exists(dirToCompress))
            {
                Directory.Delete(dirToCompress, true);
            }
        }

        /// <summary>
        /// Adds the file to the zip archive; a file that cannot be read in place (still locked by the process that writes it)
        /// is added from a copy in dirToCompress. </summary>
        static void AddEntryForFile(ZipArchive aZip, string strFilePath, string dirToCompress)
        {
            try
            {
                // Add the entry for each file
                aZip.CreateEntryFromFile(strFilePath, Path.GetFileName(strFilePath));
            }
            catch (Exception)
            {
                // File Copy
                string destinationFilePath = Path.Combine(dirToCompress, Path.GetFileName(strFilePath));
                File.Copy(strFilePath, destinationFilePath);
                aZip.CreateEntryFromFile(destinationFilePath, Path.GetFileName(destinationFilePath));
                File.Delete(destinationFilePath);
            }
        }
    }
}
