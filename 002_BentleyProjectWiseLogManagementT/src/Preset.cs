/*
 * Represents a preset stored as a zip archive with a display name and info text, and lists the
 * archive's entry names as soon as it is constructed.
 */
using System.Collections.Generic;
using System.IO.Compression;

namespace Bentley.ProjectWise.LogManagementTool
{
    class Preset
    {
        public string FolderName { get; private set; }
        public string DecoratedName { get; private set; }
        public string Info { get; private set; }
        public string ZipFileName { get; private set; }
        public List<string> AffectedFilesList { get; private set; }

        public Preset(string folderName, string decoratedName, string info = "", string folderPath = @"../../presets/")
        {
            FolderName = folderName;
            // Builds '<folderPath><folderName>\<folderName>.zip'; for example, folderPath
            // 'presets/' and folderName 'X' give 'presets/X\X.zip', so folderPath must end with a
            // separator.
            ZipFileName = string.Format("{0}{1}\\{2}.zip", folderPath, folderName, folderName);
            DecoratedName = decoratedName;
            Info = info;

            fillAffectedFiles(ZipFileName);
        }

        /// <summary>
        /// Entries are listed in archive order, which ApplyPreset relies on when indexing
        /// archive.Entries; a missing or unreadable zip throws out of the constructor.
        /// </summary>
        private void fillAffectedFiles(string zipFilePath)
        {
            AffectedFilesList = new List<string>();

            using (ZipArchive archive = System.IO.Compression.ZipFile.OpenRead(zipFilePath))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    AffectedFilesList.Add(entry.FullName);
                }
            }
        }
    }
}
