/*
 * Extension helpers for the project plugin. They clone WinForms controls by reflection and rename
 * files from a folder naming rule, with an optional 127-character file-name limit. They also
 * resolve ODMA ids and DMS folders for local paths. When the DMS provider cannot resolve a path,
 * the working-folder root is derived from the path and compared with the working folder of each
 * logged-in connection. A further helper copies names and types onto new attachments from existing
 * ones with the same id.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using PwdiProjectPresentation;
using Control = System.Windows.Forms.Control;

namespace ProjectPlugin.Utils
{
    public static class Extenstions
    {
        public static T Clone<T>(this T controlToClone)
            where T : Control
        {
            // Only public instance properties of T are read. Each writable one except WindowTarget
            // has its value assigned to the new instance as is, so values that are references are
            // shared rather than copied.
            PropertyInfo[] controlProperties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance);
            // T needs a public parameterless constructor for CreateInstance to succeed.
            T instance = Activator.CreateInstance<T>();

            foreach (var propInfo in controlProperties)
                if (propInfo.CanWrite && (propInfo.Name != "WindowTarget")) propInfo.SetValue(instance, propInfo.GetValue(controlToClone, null), null);

            return instance;
        }

        /// <summary>
        /// Can throw exception
        /// </summary>
        /// <param name="filepath">file path to be changed if naming rule exists</param>
        /// <param name="folder">naming rule</param>
        /// <param name="attributes">atr values</param>
        /// <param name="restrictFileNameLengthForPW">if true, shortening file name to avoid error in PW with file names of max. size 127 </param>
        public static string GetNameByRule(this PwdiProject.ProjectFolder folder, string filepath, Dictionary<string, string> attributes,
            bool restrictFileNameLengthForPW = false)
        {
            string result = filepath;

            if (!string.IsNullOrEmpty(folder.NamingRule))
            {
                try
                {
                    // The naming rule is filled from the attribute values; a null result leaves
                    // the path unchanged.
                    string newName = Application.Instance.ProjectViewModel.ParameterProvider.ApplyParameters(folder.NamingRule, attributes);

                    if (null != newName)
                    {
                        var fileInfo = new FileInfo(filepath);

                        if (fileInfo.Directory != null)
                        {
                            // The new name keeps the original folder and extension: "C:\w\a.dwg"
                            // with the rule giving "P-01" becomes "C:\w\P-01.dwg".
                            string newFileName = Path.Combine(fileInfo.Directory.FullName, newName + fileInfo.Extension);

                            if (fileInfo.Exists)
                            {
                                // A different file already holding the target name is deleted
                                // first; a target that differs only by letter case is the same
                                // file and is kept.
                                if (File.Exists(newFileName) && !string.Equals(newFileName, fileInfo.FullName, StringComparison.OrdinalIgnoreCase)) File.Delete(newFileName);

                                try
                                {
                                    fileInfo.MoveTo(newFileName);
                                }
                                catch
                                {
                                    // If the move fails, the file is copied instead, leaving the
                                    // original in place.
                                    fileInfo.CopyTo(newFileName);
                                }
                            }

                            result = newFileName;
                        }
                    }
                }
                catch
                {
                    // Any failure while applying the rule or moving the file is only logged, and
                    // result keeps its last value.
                    PwdiProjectPresentation.Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__, folder.NamingRule, filepath), true);
                }
            }

            if (!restrictFileNameLengthForPW) return result;

            var oldName = Path.GetFileName(result);
            // The length check applies to the renamed file's name, and only names of 127 or more
            // characters go on.
            if ((oldName == null) || (oldName.Length < 127)) return result;

            var name = Path.GetFileName(filepath);
            if (name == null) return result;

            if (name.Length < 127)
            {
                PwdiProjectPresentation.Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.Extenstions_GetNameByRule_Can_t_use_template_applied_file_name___0___as_it_exceeds_maximum_size___2____the_original_file_name___1___will_be_used_instead, oldName, name, 127), true);
                // When the original name is short enough, the rule is dropped and the renamed file
                // is moved back. This call sits outside the try block, so it can throw.
                if (File.Exists(result) && !File.Exists(filepath)) File.Move(result, filepath);
                result = filepath;
            }
            else
            {
                var ext = Path.GetExtension(name);
                var nameWe = Path.GetFileNameWithoutExtension(name);
                // An over-long original name is cut to exactly 127 characters with its extension
                // kept. For a 130-character "x…x.dwg", 123 characters of stem are kept and ".dwg"
                // is appended. Only the path is changed here; no file on disk is renamed.
                var newName = nameWe.Substring(0, 127 - ext.Length) + ext;
                PwdiProjectPresentation.Messages.Ump.Provider.WriteWarning(string.Format(LocalizedStrings.Extenstions_GetNameByRule_File_name___0___exceeds_maximum_size___2___and_it_will_be_shortened_to___1__, name, newName, 127), true);
                var pathWithoutFile = Path.GetDirectoryName(filepath);
                if (pathWithoutFile != null) result = Path.Combine(pathWithoutFile, newName);
            }

            return result;
        }

        /// <summary>
        /// Returns the lower-cased parent of a DMS document folder, or null. For
        /// "C:\PW\D123\ver2\a.dwg", "c:\pw\d123\ver2" ends in "ver2" and so steps up to
        /// "c:\pw\d123". Its name starts with "d", so the result is "c:\pw".
        /// </summary>
        public static string GetWorkingFolderLwr(string path)
        {
            if (null == path) return null;

            string dir = Path.GetDirectoryName(path);

            if (null == dir) return null;

            string dirLwr = dir.ToLower();

            if (String.IsNullOrEmpty(dirLwr)) return null;

            // A version subfolder is skipped, so the document folder is tested instead.
            if (Path.GetFileName(dirLwr).StartsWith("ver")) dirLwr = Path.GetDirectoryName(dirLwr);

            string dirName = Path.GetFileName(dirLwr);
            // Only folder names starting with "d" match; any other name gives null.
            if (dirName != null && (dirName.StartsWith("dms") || dirName.StartsWith("d")))
                return Path.GetDirectoryName(dirLwr);

            return null;
        }

        /// <summary>
        /// Return ODMA Id from file path.
        /// If the ODMA Provider fails to determine OdmaId from file path and the file looks like it is located in a DMS Working Folder, then
        /// the logged-in connection whose Working Folder matches the file location is used to find the OdmaId
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string GetOdmaidWithConnectionSwitch(this string path)
        {
            string odma = Dms.Provider.OdmaIdFromPath(path);
            if (!String.IsNullOrEmpty(odma)) return odma;

            // The connection search runs only for paths that look like DMS paths and whose
            // working-folder root can be derived.
            if (!path.LooksLikeDmsPath()) return null;

            string pathLwr = GetWorkingFolderLwr(path);
            if (String.IsNullOrEmpty(pathLwr)) return null;

            string wf;

            foreach (var conn in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
            {
                try
                {
                    wf = conn.WorkingFolder;

                    if (String.IsNullOrEmpty(wf)) continue;

                    // The working folder is made full and lower-case so it compares with the
                    // lower-cased root from GetWorkingFolderLwr.
                    wf = Path.GetFullPath(wf).ToLower();

                    if (wf != pathLwr) continue;

                    // The first logged-in connection whose working folder matches resolves the id.
                    // A connection that throws is skipped, and null is returned when none matches.
                    return conn.OdmaIdFromPath(path);
                }
                catch { }
            }

            return null;
        }

        public static DmsApi.Folder GetFolderWithConnectionSwitch(this string path)
        {
            // Gives null for an empty path, null when no connection matches, and
            // Folder.NotDmsFolder when the path does not look like a DMS location.
            if (String.IsNullOrEmpty(path)) return null;

            path = Path.GetFullPath(path);

            var folder = Dms.Provider.FolderFromPath(path);

            if (!DmsApi.Folder.IsNullOrNotDms(folder)) return folder;

            string pathLwr = path;

            // For a path ending in a backslash, a dummy file name is appended, so
            // GetWorkingFolderLwr treats the folder itself as the file's directory.
            if (pathLwr.EndsWith("\\")) pathLwr = Path.Combine(path, "somefile");

            // "http://..." is not supported by DMS API, so this method tries to
            // find DMS location on local file system
            if (!pathLwr.LooksLikeDmsPath()) return DmsApi.Folder.NotDmsFolder;

            pathLwr = GetWorkingFolderLwr(pathLwr);

            if (String.IsNullOrEmpty(pathLwr)) return DmsApi.Folder.NotDmsFolder;

            foreach (var conn in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
            {
                var wf = conn.WorkingFolder;

                if (null == wf) continue;

                wf = Path.GetFullPath(wf).ToLower();

                if (wf != pathLwr) continue;

                // On a match, the folder is looked up again through the provider with the full
                // path.
                return Dms.Provider.FolderFromPath(path);
            }

            return null;
        }

        /// <summary>
        /// Updates name and type of new attachments with values from existing
        /// </summary>
        public static List<PwdiProject.Attachment> UpdatePropertiesByExisting(this List<PwdiProject.Attachment> newAttachments, List<PwdiProject.Attachment> existingAttachments)
        {
            // The new list itself is modified and returned, and a null existing list leaves it
            // untouched.
            if (null == existingAttachments) return newAttachments;

            foreach (var newAttachment in newAttachments)
            {
                // The first existing attachment with the same id supplies Name and AttachmentType;
                // unmatched new attachments keep their own values.
                var existing = existingAttachments.FirstOrDefault(at => at.AttachmentId == newAttachment.AttachmentId);

                if (null != existing)
                {
                    newAttachment.Name = existing.Name;
                    newAttachment.AttachmentType = existing.AttachmentType;
                }
            }

            return newAttachments;
        }
    }
}
