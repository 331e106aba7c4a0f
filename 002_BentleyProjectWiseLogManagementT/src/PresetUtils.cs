/*
 * Manages logging presets. FindExistingPresets fills the static presets list from preset folders
 * on disk. ApplyPreset overwrites matching logging config files with copies from a preset's zip.
 * SetLogPriority copies one config file while rewriting its priority elements to a single level.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace Bentley.ProjectWise.LogManagementTool
{
    class PresetUtils
    {
        /// <summary>
        /// Member names are lowercase because their ToString output is written into the priority
        /// value attribute.
        /// </summary>
        public enum LoggerPriority
        {
            error,
            warn,
            info,
            debug,
            fatal,
            all
        }

        /// <summary>
        /// Null until FindExistingPresets runs; each run replaces the list.
        /// </summary>
        public static List<Preset> presets;

        public static void FindExistingPresets()
        {
            presets = new List<Preset>();

            string path = null;
            // Looks in ../../presets/ first, then presets/ relative to the working directory; if
            // neither exists, the list stays empty.
            if (Directory.Exists(@"../../presets/"))
            {
                path = @"../../presets/";
            }
            else if (Directory.Exists(@"presets/"))
            {
                path = @"presets/";
            }

            if (path == null)
                return;

            foreach(string dir in Directory.GetDirectories(path))
            {
                string folderName = Path.GetFileName(dir);
                // A subfolder counts as a preset only if it holds a zip named after the folder.
                if (File.Exists(Path.Combine(dir, folderName + ".zip")))
                {
                    string decInfo = "";
                    string decName = folderName;
                    string info = "";
                    if (File.Exists(Path.Combine(dir, folderName + ".info")))
                    {
                        using (StreamReader reader = new StreamReader(File.Open(Path.Combine(dir, folderName + ".info"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                        {
                            decInfo = reader.ReadToEnd();
                        }

                        if (!string.IsNullOrWhiteSpace(decInfo))
                        {
                            // Splitting on the newline characters and dropping empty parts makes
                            // the first non-blank line the display name.
                            decName = decInfo.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries).First();
                            // Info is the text with that name plus a newline removed wherever it
                            // occurs; if no newline follows the name, the name stays in the info.
                            info = decInfo.Replace(decName + Environment.NewLine, "");
                        }
                    }
                    Preset preset = new Preset(folderName, decName, info, path);
                    presets.Add(preset);
                }
            }
        }

        public static int ApplyPreset(Preset preset)
        {
            // Each config path is matched to a zip entry by file name alone, so entries stored
            // under a folder inside the zip never match.
            var filesList = LogFindingUtils.getLogXMLFilePaths();
            int affectedFilesCount = 0;
            using (ZipArchive archive = System.IO.Compression.ZipFile.OpenRead(preset.ZipFileName))
            {
                foreach (var logFilePath in filesList)
                {
                    if (preset.AffectedFilesList.Contains(Path.GetFileName(logFilePath)))
                    {
                        // The index found in AffectedFilesList is used on archive.Entries, which
                        // holds because both list the same zip's entries in the same order.
                        int idx = preset.AffectedFilesList.IndexOf(Path.GetFileName(logFilePath));
                        // The old file is deleted first because ExtractToFile without overwrite
                        // throws when the target exists.
                        File.Delete(logFilePath);
                        archive.Entries[idx].ExtractToFile(logFilePath);
                        affectedFilesCount++;
                    }
                }
            }
            // Returns the number of config files replaced, or zero when none matched.
            return affectedFilesCount;
        }

        /// <summary>
        /// Copies the file line by line to newFileName, which is created or truncated, replacing
        /// each exact self-closing priority element for the five levels with the chosen one. Other
        /// spellings, such as extra spaces or value 'all', pass through unchanged.
        /// </summary>
        public static void SetLogPriority(string originalFileName, string newFileName, LoggerPriority loggerPriority = LoggerPriority.all)
        {
            FileStream originalFile = File.Open(originalFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            FileStream newFile = File.Open(newFileName, FileMode.Create);
            string buffer;
            using (StreamReader reader = new StreamReader(originalFile))
            {
                using (StreamWriter writer = new StreamWriter(newFile))
                {
                    while (!reader.EndOfStream)
                    {
                        buffer = reader.ReadLine();
                        buffer = buffer.Replace(@"<priority value=""error""/>", string.Format(@"<priority value=""{0}""/>", loggerPriority.ToString()))
                            .Replace(@"<priority value=""warn""/>", string.Format(@"<priority value=""{0}""/>", loggerPriority.ToString()))
                            .Replace(@"<priority value=""debug""/>", string.Format(@"<priority value=""{0}""/>", loggerPriority.ToString()))
                            .Replace(@"<priority value=""fatal""/>", string.Format(@"<priority value=""{0}""/>", loggerPriority.ToString()))
                            .Replace(@"<priority value=""info""/>", string.Format(@"<priority value=""{0}""/>", loggerPriority.ToString()));
                        writer.WriteLine(buffer);
                    }
                }
            }
        }
    }
}
