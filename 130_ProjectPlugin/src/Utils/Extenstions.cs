/*
 * Helpers for the project plugin. GetNameByRule renames a file on disk using the folder's naming
 * rule and can fall back or shorten when the name is too long. GetOdmaidWithConnectionSwitch and
 * GetFolderWithConnectionSwitch first resolve a path with the current DMS provider; if that fails
 * but the path looks like a DMS path, they derive a lowercase working folder with
 * GetWorkingFolderLwr and look for a logged-in connection whose working folder matches. The
 * remaining helpers clone a WinForms control through reflection and copy attachment names and
 * types from an older list.
 */
using DmsApi;
using PwdiProject;
using PwdiProjectPresentation;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.IO;

namespace ProjectPlugin.Utils
{
    public static class Extenstions
    {
        /// <summary>
        /// File names must be shorter than this to pass the length check; truncation produces names
        /// of exactly this length.
        /// </summary>
        private const int MaxFileNameSize = 127;

        /// <summary>
        /// Builds a new T with its parameterless constructor and copies every public, writable
        /// instance property declared on T, except WindowTarget. Properties of a more derived
        /// runtime type are not copied, and the result is always of type T.
        /// </summary>
        public static T Clone<T>(this T controlToClone) where T : Control
        {
            PropertyInfo[] controlProperties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance);

            T instance = (T)Activator.CreateInstance(typeof(T));

            foreach (PropertyInfo propInfo in controlProperties)
            {
                if (propInfo.CanWrite)
                {
                    if (propInfo.Name != "WindowTarget")
                        propInfo.SetValue(instance, propInfo.GetValue(controlToClone, null), null);
                }
            }

            return instance;
        }

        public static string GetNameByRule(this ProjectFolder folder, string filepath, Dictionary<string, string> attributes, bool restrictFileNameLengthForPW = false)
        {
            var newPath = filepath;

            // The rule yields a name without extension; the original directory and extension are
            // kept. When the file exists it is renamed on disk, and any other file already at the
            // target is deleted first (a case-only difference counts as the same file). The new
            // path is returned even if the file does not exist.
            if (!string.IsNullOrEmpty(folder.NamingRule))
            {
                try
                {
                    var newFileName = Application.Instance.ProjectViewModel.ParameterProvider.ApplyParameters(folder.NamingRule, attributes);

                    if (newFileName != null)
                    {
                        var fi = new FileInfo(filepath);
                        if (fi.Directory != null)
                        {
                            var filename = Path.Combine(fi.Directory.FullName, newFileName + fi.Extension);
                            if (fi.Exists)
                            {
                                if (File.Exists(filename) && !string.Equals(filename, fi.FullName, StringComparison.OrdinalIgnoreCase))
                                    File.Delete(filename);
                                fi.MoveTo(filename);
                            }
                            newPath = filename;
                        }
                    }
                }
                catch
                {
                    Messages.Ump.Provider.WriteError(
                        string.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__,
                        folder.NamingRule,
                        filepath), true);
                }
            }
            // A name under the limit is returned unchanged; otherwise the outcome depends on
            // whether the original name was itself too long.
            if (restrictFileNameLengthForPW)
            {
                var originalFileName = Path.GetFileName(newPath);
                if (originalFileName == null || originalFileName.Length < MaxFileNameSize)
                    return newPath;

                var name = Path.GetFileName(filepath);

                if (name != null)
                {
                    // Both names are too long, so the original name is cut to the limit while its
                    // extension is kept: a 150-character name ending in ".dwg" keeps 123
                    // characters plus ".dwg", 127 in all. Only the returned path changes; nothing
                    // is moved on disk here.
                    if (name.Length >= MaxFileNameSize)
                    {
                        var fileExtension = Path.GetExtension(name);
                        var fileNameWithoutExtension = Path.GetFileNameWithoutExtension(name);
                        var fileNewName = fileNameWithoutExtension.Substring(0, MaxFileNameSize - fileExtension.Length) + fileExtension;
                        Messages.Ump.Provider.WriteWarning(
                            string.Format(LocalizedStrings.Extenstions_GetNameByRule_File_name___0___exceeds_maximum_size___2___and_it_will_be_shortened_to___1__,
                                name,
                                fileNewName,
                                MaxFileNameSize), true);

                        var dirName = Path.GetDirectoryName(filepath);
                        {
                            if (dirName != null) newPath = Path.Combine(dirName, fileNewName);
                        }
                    }
                    else
                    {
                        // Only the rule-built name is too long, so the renamed file is moved back
                        // to its original path (if it sits at the new path and the original is
                        // free), and the original path is returned.
                        Messages.Ump.Provider.WriteError(
                            string.Format(LocalizedStrings.Extenstions_GetNameByRule_Can_t_use_template_applied_file_name___0___as_it_exceeds_maximum_size___2____the_original_file_name___1___will_be_used_instead,
                                originalFileName,
                                name,
                                MaxFileNameSize),
                                true);
                        if (File.Exists(newPath) && !File.Exists(filepath))
                            File.Move(newPath, filepath);
                        newPath = filepath;
                    }
                }
            }
            return newPath;
        }

        /// <summary>
        /// Returns the lowercase parent of a DMS document folder, or null. The file's directory is
        /// lowercased; a last segment starting with "ver" is skipped upward, and if the next
        /// segment starts with "d" its parent is returned. Example: "C:\Work\dms12\ver3\a.dwg"
        /// gives "c:\work\dms12\ver3", then "c:\work\dms12", then "c:\work".
        /// </summary>
        public static string GetWorkingFolderLwr(string path)
        {
            if (null == path)
                return null;

            var directoryName = Path.GetDirectoryName(path);
            if (directoryName == null)
            {
                Debug.WriteLine("Failed Path.GetDirectoryName(" + path + ")");
                return null;
            }
            var lookfor = directoryName.ToLower();
            if (string.IsNullOrEmpty(lookfor))
            {
                Debug.WriteLine("Failed Path.GetDirectoryName(" + path + ")");
                return null;
            }
            if (Path.GetFileName(lookfor).StartsWith("ver"))
                lookfor = Path.GetDirectoryName(lookfor);

            var folderName = Path.GetFileName(lookfor); //If we are in a DMS folder, we should go up a level
            if (null != folderName && (folderName.StartsWith("dms") || folderName.StartsWith("d")))
                return Path.GetDirectoryName(lookfor);

            return null;
        }

        public static string GetOdmaidWithConnectionSwitch(this string path)
        {
            /* Fast attempt to resolve path with currently set DMS connection*/
            var id = Dms.Provider.OdmaIdFromPath(path);
            if (!string.IsNullOrEmpty(id)) return id;

            // A path that does not look like a DMS path is never tried against other connections.
            if (!DmsExtenstions.LooksLikeDmsPath(path)) return null;

            /*This is seems to be dms path, but it cannot be resolved with current connections*/
            var lookfor = GetWorkingFolderLwr(path);
            if (string.IsNullOrEmpty(lookfor)) return null;

            /*Try resolve path with some dms connection*/
            foreach (var connection in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
            {
                try
                {
                    var sfolder = connection.WorkingFolder;
                    if (string.IsNullOrEmpty(sfolder))
                    {
                        continue;
                    }
                    sfolder = Path.GetFullPath(sfolder).ToLower();
                    if (sfolder == lookfor)
                    {
                        return connection.OdmaIdFromPath(path);
                    }
                }
                catch
                {
                    /*Do not bother with failed connection*/
                }
            }

            return null;
        }

        public static DmsApi.Folder GetFolderWithConnectionSwitch(this string path)
        {
            if (string.IsNullOrEmpty(path)) return null;

            // Normalized first so that both the provider and the later working-folder comparison
            // see a full path.
            path = Path.GetFullPath(path);

            /* Fast attempt to resolve path with currently set DMS connection*/
            var folder = Dms.Provider.FolderFromPath(path);
            if (!Folder.IsNullOrNotDms(folder))
                return folder;

            // A trailing backslash would make the folder its own file name, so a dummy file name
            // is appended; then GetWorkingFolderLwr treats the folder itself as the directory:
            // "C:\Work\dms12\" becomes "C:\Work\dms12\somefile".
            var fileLikePath = path;
            if (fileLikePath.EndsWith("\\"))
                fileLikePath = Path.Combine(path, "somefile");

            if (!DmsExtenstions.LooksLikeDmsPath(fileLikePath))
                return Folder.NotDmsFolder;

            /*This is seems to be dms path, but it cannot be resolved with current connections*/
            var lookfor = GetWorkingFolderLwr(fileLikePath);
            if (string.IsNullOrEmpty(lookfor)) return Folder.NotDmsFolder;

            /*Try resolve path with some dms conection*/
            foreach (var connection in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
            {
                var workingFolder = connection.WorkingFolder;
                if (null == workingFolder) continue;
                workingFolder = Path.GetFullPath(workingFolder).ToLower();
                if (workingFolder == lookfor)
                {
                    return Dms.Provider.FolderFromPath(path);
                }
            }

            return null;
        }

        /// <summary>
        /// Changes the new list in place and returns it: each new attachment whose AttachmentId
        /// matches an existing one (first match wins) takes that one's Name and AttachmentType. A
        /// null existing list leaves it unchanged.
        /// </summary>
        public static List<Attachment> UpdatePropertiesByExisting(this List<Attachment> newAttachments, List<Attachment> existingAttachments)
        {
            if (null == existingAttachments)
                return newAttachments;
            foreach (var newAttachment in newAttachments)
            {
                var oldAttachment = existingAttachments.FirstOrDefault(at => at.AttachmentId == newAttachment.AttachmentId);
                if (null == oldAttachment) continue;
                newAttachment.Name = oldAttachment.Name;
                newAttachment.AttachmentType = oldAttachment.AttachmentType;
            }
            return newAttachments;
        }
    }
}
