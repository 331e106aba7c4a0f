/*
 * Tracks which working folder and data shortcut project are current by reading and rewriting
 * ShortcutFolders.xml in the root's Project Management folder, where a current WorkingFolder or
 * ShortcutFolder carries current="-1" and the others "0". Reinitialise builds a WorkingDirectory
 * from the flagged folder: DMS-backed when the path matches the DMS folder pattern and a DMS
 * location resolves, local otherwise. It then fetches and reloads the flagged project and updates
 * its drawings. SetCurrentProject writes a selection back. Dms must be assigned before the
 * WorkingDirectory getter or the resource resolver runs, since both call it directly.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;
using System.Management;
using System.Text.RegularExpressions;
using System.Xml;
using System.Globalization;
using System.Windows;
using System.Reflection;

namespace CivilDataShortcut
{
    public class WDManager
    {
        CultureInfo m_cultureInfo;
        String configLocation;
        private WorkingDirectory m_workingDirectory;

        /// <summary>
        /// Starts true and CheckIntegratedMode can clear it. Reinitialise sets it back after
        /// falling back to a local folder, so only one DMS attempt is skipped.
        /// </summary>
        private bool m_integratedMode = true;

        /// <summary>
        /// An unknown culture name makes CultureInfo throw. The same culture feeds the localized
        /// strings and the ProjectWise UI culture scope, and the resolver is hooked for normal and
        /// reflection-only loads alike.
        /// </summary>
        public WDManager(string rootfolder, string culture)
        {
            configLocation = Path.Combine(rootfolder, "Project Management");
            m_cultureInfo = new CultureInfo(culture);

            CheckIntegratedMode();

            LocalizedStrings.Culture = m_cultureInfo;

            ProjectWiseUICultureSetter.Culture = m_cultureInfo;

            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += CurrentDomain_AssemblyResolve;
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// Asks WMI for this process's parent id. Integrated mode is turned off only when the
        /// parent is named aclauncher (compared lower-case) or cannot be read. With no WMI result
        /// the default true stands, and the loop stops at the first parent read successfully.
        /// </summary>
        private void CheckIntegratedMode()
        {
            int parentProcessId;
            Process currentProcess = Process.GetCurrentProcess();
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("select ParentProcessId from Win32_Process where ProcessId=" + currentProcess.Id);
            ManagementObjectCollection objects = searcher.Get();
            if (objects.Count != 0)
            {
                foreach (ManagementObject obj in objects)
                {
                    try
                    {
                        parentProcessId = int.Parse(obj["ParentProcessId"].ToString());
                        Process parentProcess = Process.GetProcessById(parentProcessId);
                        m_integratedMode = !string.Equals(parentProcess.ProcessName.ToLower(), "aclauncher");
                        break;
                    }
                    catch (Exception)
                    {
                        m_integratedMode = false;
                    }
                }
            }
        }

        static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            if (args.Name.StartsWith("DataShortcutProject.Core.resources") || args.Name.StartsWith("DataShortcutProject.Presentation.resources"))
            {
                String tempCulture = LocalizedStrings.Culture.Name.ToLower();

                // Only the exact name en is skipped; en-US still goes through the file lookup.
                if (string.Equals("en", tempCulture))
                {
                    return null;
                }

                String assemblyName = args.Name.Substring(0, args.Name.IndexOf(','));

                String newPath = Path.GetDirectoryName(Dms.GetType().Assembly.CodeBase);
                newPath = newPath.Replace("file:\\", "file://");
                newPath = newPath + "/" + tempCulture + "/" + assemblyName + ".dll";
                newPath = newPath.Replace("\\", "/");

                string localpath = newPath.Replace("file://", "");
                localpath = localpath.Replace("/", "\\");

                if (!File.Exists(localpath))
                {
                    WriteLog("WDManager resolving assembly failed, file not found: " + localpath);
                    return null;
                }

                AssemblyName anCoreResurces = new AssemblyName(assemblyName);
                Version procVersion = Dms.GetType().Assembly.GetName().Version;
                // The version in the request is not reused; the satellite is requested with the
                // Dms assembly's major.minor.build and no revision.
                anCoreResurces.Version = new Version(procVersion.Major, procVersion.Minor, procVersion.Build);
                anCoreResurces.CodeBase = newPath;

                try
                {
                    WriteLog("WDManager resolving assembly: " + localpath);

                    return Assembly.Load(anCoreResurces);
                }
                catch (Exception e)
                {
                    WriteLog("WDManager resolving assembly failed: " + e.Message);
                }
            }
            return null;
        }

        public CultureInfo CultureInfo
        {
            get { return m_cultureInfo; }
        }

        /// <summary>
        /// Matches a path whose parent folder is dms plus five digits or d plus seven digits,
        /// optionally followed by a ver-plus-five-digits folder, then a final name. Example:
        /// C:\W\dms00012\a.dwg and C:\W\d0000012\ver00003\a.dwg match, but C:\W\dms12\a.dwg does
        /// not.
        /// </summary>
        public static bool LooksLikeDmsPath(string sPath)
        {
            string pattern = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$";
            Regex regex = new Regex(pattern, RegexOptions.IgnoreCase);
            return regex.IsMatch(sPath);
        }

        public static bool LooksLikeDmsVersionedPath(string sPath)
        {
            string pattern = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$";
            Regex regex = new Regex(pattern, RegexOptions.IgnoreCase);
            // Group 4 is the optional ver folder, so only a matching path that contains it counts
            // as versioned.
            var groups = regex.Match(sPath);
            if (groups.Success)
                return !string.IsNullOrEmpty(groups.Groups[4].ToString());
            return false;
        }

        /// <summary>
        /// Looks up &lt;name&gt;.CivilDSProj in the working folder through the DMS, copies it out
        /// and opens it, accepting it only when its ID equals sProjectId. ODMAID keeps the found
        /// odmaid even when the copy-out, the open or the ID check fails.
        /// </summary>
        public bool FetchProject(string sWorkingDirectoryFolder, string sProjectId, out string ODMAID)
        {
            WriteLog("WDManager: FetchProject:" + (string.IsNullOrEmpty(sProjectId) ? "null" : sProjectId));
            if (string.IsNullOrEmpty(sWorkingDirectoryFolder))
            {
                ODMAID = "";
                return false;
            }

            string sProjectName = DataShortcutProject.NameFromID(sProjectId);
            string sProjectFilename = Path.Combine(sWorkingDirectoryFolder, sProjectName + ".CivilDSProj");

            ODMAID = Dms.GetOdmaidByFilename(sProjectFilename);
            if (!string.IsNullOrEmpty(ODMAID) && Dms.CopyOutDocument(ODMAID, ""))
            {
                DataShortcutProject opendProject = DataShortcutProject.OpenByDMSPRJ(sProjectFilename);
                var bRes = opendProject != null && opendProject.ID == sProjectId;
                WriteLog(bRes ? "WDManager: Project is resolved" : "WDManager: Project is not resolved");
                return bRes;
            }

            WriteLog("WDManager: Project is not resolved");
            return false;
        }

        /// <summary>
        /// Clears the first working folder flagged current. SetCurrentProject calls this before
        /// flagging another folder, so at most one stays flagged if the file started that way.
        /// </summary>
        private void ResetCurrentWorkDir(XmlDocument doc)
        {
            foreach (XmlElement workDirNode in doc.LastChild.ChildNodes)
            {
                if (workDirNode.GetAttribute("current") == "-1")
                {
                    workDirNode.SetAttribute("current", "0");
                    break;
                }
            }
        }

        /// <summary>
        /// Same as ResetCurrentWorkDir, but for the ShortcutFolder children of one working folder.
        /// </summary>
        private void ResetCurrentProjectInWorkDir(XmlElement wfNode)
        {
            foreach (XmlElement projectNode in wfNode.ChildNodes)
            {
                if (projectNode.GetAttribute("current") == "-1")
                {
                    projectNode.SetAttribute("current", "0");
                    break;
                }
            }
        }

        /// <summary>
        /// Reports whether the file's current working folder path no longer starts with the
        /// in-memory folder path, ignoring case. A missing file or no flagged folder gives false.
        /// Reading WorkingDirectory here can itself trigger Reinitialise.
        /// </summary>
        public bool IsCurrentWorkDirChanged()
        {
            string desktopRootFile = Path.Combine(configLocation, "ShortcutFolders.xml");
            if (!File.Exists(desktopRootFile)) return false;

            XmlDocument doc = new XmlDocument();
            doc.Load(desktopRootFile);

            foreach (XmlElement workDirNode in doc.LastChild.ChildNodes)
            {
                if (workDirNode.GetAttribute("current") == "-1")
                    return !workDirNode.GetAttribute("path").ToLower().StartsWith(WorkingDirectory.Folder.ToLower());
            }
            return false;
        }

        /// <summary>
        /// Removes, in every working folder, each ShortcutFolder entry for the project whose own
        /// path lies outside sWorkDir. Matches are collected first and removed afterwards, so the
        /// node list is not changed while it is walked. The file is saved, and true returned, only
        /// when something was removed.
        /// </summary>
        private bool RemoveOtherProjectReferences(string sProjectId, string sWorkDir)
        {
            string desktopRoot = Path.Combine(configLocation, "ShortcutFolders.xml");
            if (!File.Exists(desktopRoot)) return false;
            XmlDocument doc = new XmlDocument();
            doc.Load(desktopRoot);

            List<XmlElement> lDel = new List<XmlElement>();
            foreach (var sfNodeObj in doc.SelectNodes("//WorkingFolders/WorkingFolder/ShortcutFolder"))
            {
                var sfNode = sfNodeObj as XmlElement;
                if (sfNode != null && sfNode.GetAttribute("uuid") == sProjectId && !sfNode.GetAttribute("path").ToLower().StartsWith(sWorkDir.ToLower()))
                    lDel.Add(sfNode);
            }

            if (lDel.Count > 0)
            {
                foreach (var node in lDel)
                {
                    if (node.ParentNode != null)
                        node.ParentNode.RemoveChild(node);
                }
                doc.Save(desktopRoot);
                return true;
            }

            return false;
        }

        public bool SetCurrentProject(string sWorkDir, string sProjectId)
        {
            WriteLog("WDManager: SetCurrentProject");

            // Normalising separators and the trailing backslash lets the later case-insensitive
            // compare with stored paths match. For example, C:/Work/ becomes C:\Work, and if
            // NameFromID gives Road the entry path is C:\Work\Road.
            sWorkDir = sWorkDir.Replace("/", "\\");
            if (sWorkDir.EndsWith(@"\"))
                sWorkDir = sWorkDir.TrimEnd('\\');

            string sProjName = DataShortcutProject.NameFromID(sProjectId);
            string sPath = Path.Combine(sWorkDir, sProjName);
            string desktopRoot = Path.Combine(configLocation, "ShortcutFolders.xml");
            if (!File.Exists(desktopRoot)) return false;

            // This saves its own change before the file is loaded below, so doc already reflects
            // the removal.
            bool bUpdateNeeded = RemoveOtherProjectReferences(sProjectId, sWorkDir);

            XmlDocument doc = new XmlDocument();
            doc.Load(desktopRoot);

            XmlElement wfNode0 = null;
            foreach (XmlElement wfNode in doc.LastChild.ChildNodes)
            {
                if (wfNode.GetAttribute("path").Equals(sWorkDir, StringComparison.OrdinalIgnoreCase))
                {
                    wfNode0 = wfNode;
                    XmlElement sfExistNode = null;
                    foreach (XmlElement sfNode in wfNode.ChildNodes)
                    {
                        if (sfNode.GetAttribute("uuid") == sProjectId)
                        {
                            sfExistNode = sfNode;
                            // Flags the project current if it was not. If it already was and its
                            // folder is also current, nothing needs writing and true is returned
                            // without saving.
                            if (sfNode.GetAttribute("current") != "-1")
                            {
                                ResetCurrentProjectInWorkDir(wfNode);
                                sfNode.SetAttribute("current", "-1");
                            }
                            else if (wfNode.GetAttribute("current") == "-1")
                            {
                                return true;
                            }
                            break;
                        }
                    }

                    if (sfExistNode != null)
                    {
                        if (wfNode.GetAttribute("current") != "-1")
                        {
                            ResetCurrentWorkDir(doc);
                            wfNode.SetAttribute("current", "-1");
                        }
                        doc.Save(desktopRoot);
                        return true;
                    }

                    // The project is not listed under this folder: clear the old current project
                    // and append a new current entry.
                    ResetCurrentProjectInWorkDir(wfNode);

                    XmlElement sfNode0 = doc.CreateElement("ShortcutFolder");
                    sfNode0.SetAttribute("current", "-1");
                    sfNode0.SetAttribute("path", sPath);
                    sfNode0.SetAttribute("uuid", sProjectId);
                    sfNode0.SetAttribute("desc", "");
                    wfNode.AppendChild(sfNode0);

                    if (wfNode.GetAttribute("current") != "-1")
                    {
                        ResetCurrentWorkDir(doc);
                        wfNode.SetAttribute("current", "-1");
                    }
                    doc.Save(desktopRoot);
                    return true;
                }
            }

            // No working folder matched: clear the old current folder and add a new one holding
            // the project, both flagged current.
            if (wfNode0 == null)
            {
                ResetCurrentWorkDir(doc);

                XmlElement wfNode = doc.CreateElement("WorkingFolder");
                wfNode.SetAttribute("current", "-1");
                wfNode.SetAttribute("path", sWorkDir);
                XmlElement sfNode = doc.CreateElement("ShortcutFolder");
                sfNode.SetAttribute("current", "-1");
                sfNode.SetAttribute("path", sPath);
                sfNode.SetAttribute("uuid", sProjectId);
                sfNode.SetAttribute("desc", "");
                wfNode.AppendChild(sfNode);
                doc.LastChild.AppendChild(wfNode);

                doc.Save(desktopRoot);
                return true;
            }

            return bUpdateNeeded;
        }

        /// <summary>
        /// Replaces the part of the stored uuid before its first hyphen with sProjectName for the
        /// entry at sWorkDir\sProjectName; for example, Old-1a2b with name New becomes New-1a2b.
        /// The new uuid goes to ShortcutFolders.xml and then to the uuid attribute of
        /// History/ShortProjectID in _Shortcuts\ShortcutsHistory.xml. ShortcutFolders.xml is
        /// already saved when a later step returns false.
        /// </summary>
        public bool RepairProjectUuid(string sWorkDir, string sProjectName)
        {
            WriteLog("WDManager: RepairProjectUuid");

            sWorkDir = sWorkDir.Replace("/", "\\");
            if (sWorkDir.EndsWith(@"\"))
                sWorkDir = sWorkDir.TrimEnd('\\');
            string path = Path.Combine(sWorkDir, sProjectName);

            string desktopRoot = Path.Combine(configLocation, "ShortcutFolders.xml");
            if (!File.Exists(desktopRoot)) return false;

            XmlDocument doc = new XmlDocument();
            doc.Load(desktopRoot);

            string uuid = null;
            foreach (XmlElement wfNode in doc.LastChild.ChildNodes)
            {
                // Only the first working folder whose path starts with sWorkDir is searched. A
                // matching entry whose uuid has no hyphen returns false.
                if (wfNode.GetAttribute("path").ToLower().StartsWith(sWorkDir.ToLower()))
                {
                    foreach (XmlElement sfNode in wfNode.ChildNodes)
                    {
                        if (sfNode.GetAttribute("path").Equals(path, StringComparison.CurrentCultureIgnoreCase))
                        {
                            uuid = sfNode.GetAttribute("uuid");
                            if (!string.IsNullOrEmpty(uuid) && uuid.Contains("-"))
                            {
                                uuid = sProjectName + uuid.Substring(uuid.IndexOf('-'));
                                sfNode.SetAttribute("uuid", uuid);
                                doc.Save(desktopRoot);
                                break;
                            }
                            return false;
                        }
                    }
                    break;
                }
            }

            if (string.IsNullOrEmpty(uuid))
                return false;

            string shortcutsHistoryFilename = Path.Combine(path, @"_Shortcuts\ShortcutsHistory.xml");
            if (!File.Exists(shortcutsHistoryFilename)) return false;

            XmlDocument doc1 = new XmlDocument();
            doc1.Load(shortcutsHistoryFilename);

            XmlNode shortProjectIDNode = doc1.SelectSingleNode("History/ShortProjectID");
            if (shortProjectIDNode == null) return false;

            XmlAttribute attrUuid = shortProjectIDNode.Attributes["uuid"];
            if (attrUuid == null) return false;

            attrUuid.Value = uuid;
            doc1.Save(shortcutsHistoryFilename);

            return true;
        }

        /// <summary>
        /// Rebuilds WorkingDirectory from the folder flagged current, inside an odmaid cache scope.
        /// Among that folder's projects, the last one flagged current wins. When its uuid was
        /// loaded, it becomes CurrentProject and its drawings are updated. Returns true when that
        /// update reported changes or the selection was written back.
        /// </summary>
        public bool Reinitialise()
        {
            WriteLog("WDManager: Reinitialising working directory");

            string desktopRoot = Path.Combine(configLocation, "ShortcutFolders.xml");
            if (!File.Exists(desktopRoot)) return false;

            bool updated = false;
            using (new OdmaidCacheEnabler())
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(desktopRoot);

                foreach (XmlElement workDirNode in doc.LastChild.ChildNodes)
                {
                    if (workDirNode.GetAttribute("current") == "-1")
                    {
                        String sPath = workDirNode.GetAttribute("path");

                        try
                        {
                            // если находится в dms, но нет действующей сессии, то выбрасываем в локал
                            bool workingDirInDMS = LooksLikeDmsPath(Path.Combine(sPath, "filename"));
                            // The dummy file name supplies the final segment the pattern needs
                            // after the dms folder. The DMS is tried only in integrated mode and
                            // when the folder lists projects or a session exists. A DMS path
                            // returned by the lookup replaces the stored one.
                            bool bDmsDirectorySet = false;
                            if (workingDirInDMS && (workDirNode.ChildNodes.Count > 0 || Dms.IsLoggedIn()))
                            {
                                if (m_integratedMode)
                                {
                                    string sDMSLocation = Dms.GetDmsLocationByFolderPath(sPath, out var sDMSPath);
                                    if (!string.IsNullOrEmpty(sDMSLocation))
                                    {
                                        if (!string.IsNullOrEmpty(sDMSPath))
                                        {
                                            sPath = sDMSPath;
                                        }
                                        WorkingDirectory = new WorkingDirectory(sPath, sDMSLocation);
                                        bDmsDirectorySet = true;
                                    }
                                }
                            }
                            // Falling back to a local folder turns integrated mode back on, so the
                            // next Reinitialise tries the DMS again.
                            if (!bDmsDirectorySet)
                            {
                                WorkingDirectory = new WorkingDirectory(sPath);
                                if (!m_integratedMode) m_integratedMode = true;
                            }
                        }
                        catch
                        {
                            // Any failure in the DMS branch also falls back to a local folder.
                            WriteError("Exception while GetDmsLocationByFolderPath");
                            WorkingDirectory = new WorkingDirectory(sPath);
                            if (!m_integratedMode) m_integratedMode = true;
                        }

                        string odmaid = "";
                        string uuid = "";
                        foreach (XmlElement projectNode in workDirNode.ChildNodes)
                        {
                            if (projectNode.GetAttribute("current") == "-1")
                            {
                                uuid = projectNode.GetAttribute("uuid");
                                FetchProject(WorkingDirectory.Folder, uuid, out odmaid);
                            }
                        }

                        WorkingDirectory.CurrentProjectId = uuid;
                        // The choice depends only on whether FetchProject produced an odmaid, not
                        // on whether it returned true.
                        if (string.IsNullOrEmpty(odmaid))
                        {
                            WorkingDirectory.Reload();
                        }
                        else
                        {
                            WorkingDirectory.ReloadWithoutCurrent(odmaid);
                        }

                        if (!string.IsNullOrEmpty(uuid) && WorkingDirectory.Projects.ContainsKey(uuid))
                        {
                            WorkingDirectory.CurrentProject = WorkingDirectory.Projects[uuid];

                            updated |= UpdateResult.NoUpdates != WorkingDirectory.CurrentProject.UpdateAllDataShortcutDWGs();
                        }
                        // Only the first folder flagged current is processed.
                        break;
                    }
                }
            }
            // m_workingDirectory is checked first so the getter cannot re-enter Reinitialise. For
            // a non-local directory, the selection is written back under WorkingDirectory.Folder,
            // which may hold the DMS-supplied path instead of the stored one.
            if (m_workingDirectory != null && !WorkingDirectory.IsLocal && !string.IsNullOrEmpty(WorkingDirectory.CurrentProjectId) && !string.IsNullOrEmpty(WorkingDirectory.Folder))
            {
                updated |= SetCurrentProject(WorkingDirectory.Folder, WorkingDirectory.CurrentProjectId);
            }
            return updated;
        }

        /// <summary>
        /// Lazy: the first read with an unset field and the DMS enabled runs Reinitialise. With the
        /// DMS disabled, or no ShortcutFolders.xml, the field stays null.
        /// </summary>
        public WorkingDirectory WorkingDirectory
        {
            get
            {
                if (m_workingDirectory == null && Dms.IsDmsEnabled())
                    Reinitialise();
                return m_workingDirectory;
            }
            set { m_workingDirectory = value; }
        }

        /// <summary>
        /// Shared by every instance, the assembly resolver and OdmaidCacheEnabler.
        /// </summary>
        public static DmsInterface Dms { get; set; }

        /// <summary>
        /// These logging helpers do nothing until Dms is assigned.
        /// </summary>
        public static void WriteLog(string message)
        {
            if (Dms != null) Dms.WriteLog(message);
        }
        public static void WriteError(string message)
        {
            if (Dms != null) Dms.WriteError(message);
        }
    }
}
