/*
 * Keeps the data-shortcut projects of one working folder in a dictionary keyed by project ID,
 * rebuilt from disk on each reload. When a DMS folder is set, each package file in the folder is
 * first refreshed from DMS and loaded, and the unpacked folder of the same name is then skipped.
 * Any other sub-folder counts as a project only if it holds _Shortcuts\ShortcutsHistory.xml. After
 * the rebuild, CurrentProject is looked up again by CurrentProjectId.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace CivilDataShortcut
{
    // The Civil working folder: its data-shortcut projects, as unpacked folders (local) or as .CivilDSProj
    // packages kept in the DMS folder that the working folder stands for.
    public class WorkingDirectory
    {
        public WorkingDirectory(string folder) : this(folder, null)
        {
        }

        /// <summary>
        /// A null or empty dmsFolder makes the directory local, so only unpacked folders are
        /// loaded.
        /// </summary>
        public WorkingDirectory(string folder, string dmsFolder)
        {
            Folder = folder;
            DmsFolder = dmsFolder;
            Projects = new Dictionary<string, DataShortcutProject>();
        }

        public string Folder { get; private set; }
        public string DmsFolder { get; private set; }
        public bool IsLocal { get { return string.IsNullOrEmpty(DmsFolder); } }
        public IDictionary<string, DataShortcutProject> Projects { get; private set; }
        public string CurrentProjectId { get; set; }
        public DataShortcutProject CurrentProject { get; set; }

        public void Reload()
        {
            ReloadWithoutCurrent(null);
        }

        // Reloads the projects, refreshing each package from DMS except the current one (already fetched).
        public void ReloadWithoutCurrent(string currentOdmaid)
        {
            // Clearing first means a missing or empty Folder leaves no projects behind.
            Projects.Clear();
            if (string.IsNullOrEmpty(Folder) || !Directory.Exists(Folder)) return;

            // Holds each package's path without its extension, ignoring case:
            // "C:\W\Road.CivilDSProj" adds "C:\W\Road", so the sub-folder C:\W\Road is not loaded
            // a second time.
            var packaged = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (!IsLocal)
            {
                foreach (var package in Directory.GetFiles(Folder, "*" + DataShortcutProject.Ext))
                {
                    var odmaid = WDManager.Dms.GetOdmaidByFilename(package);
                    // A package with no ODMA id, or the one already fetched, is loaded as it is on
                    // disk.
                    if (!string.IsNullOrEmpty(odmaid) && odmaid != currentOdmaid)
                        WDManager.Dms.CopyOutDocument(odmaid, "");
                    Add(DataShortcutProject.CreateDmsFromFile(package, this));
                    packaged.Add(Path.Combine(Folder, Path.GetFileNameWithoutExtension(package)));
                }
            }

            foreach (var folder in Directory.GetDirectories(Folder))
            {
                if (packaged.Contains(folder) || !File.Exists(Path.Combine(folder, "_Shortcuts", "ShortcutsHistory.xml")))
                    continue;
                Add(IsLocal ? DataShortcutProject.CreateLocalFromFolder(folder, this)
                            : DataShortcutProject.CreateEmptyDMSProjectFromFolder(folder, this));
            }

            // An empty CurrentProjectId leaves CurrentProject untouched; an ID no longer found
            // sets it to null.
            if (!string.IsNullOrEmpty(CurrentProjectId))
            {
                DataShortcutProject current;
                CurrentProject = Projects.TryGetValue(CurrentProjectId, out current) ? current : null;
            }
        }

        private void Add(DataShortcutProject project)
        {
            // Projects without an ID are dropped, and a later project with an ID already present
            // replaces the earlier one.
            if (project != null && !string.IsNullOrEmpty(project.ID))
                Projects[project.ID] = project;
        }
    }
}
