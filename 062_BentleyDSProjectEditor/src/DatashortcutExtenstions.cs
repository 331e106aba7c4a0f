/*
 * Extension methods over data shortcut projects. They repath shortcuts to the files their ODMA ids
 * resolve to, find shortcuts that share a source or are linked as alignment parent and child, and
 * relink shortcuts in a document's reference set. They also parse ODMA ids, monikers and file
 * names. Shared sources are matched on ReferenceODMAID, Filename or DWGRelPath. Parents and
 * children are matched by handle pair or alignment name plus a path-suffix test. Most lookups go
 * through the shared Dms.Provider, and relinking changes both the shortcut and doc.References.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using CivilDataShortcut;

namespace Bentley.DSProjectEditor
{
    public static class DatashortcutExtenstions
    {
        /// <summary>
        /// Runs in three passes. The first copies ODMA ids from the reference information and
        /// repoints Filename and DWGRelPath, recording old filename to new path. The second remaps
        /// ParentAlignmentPath through that map. The third rewrites ".\"-relative paths of
        /// shortcuts without an ODMA id so they are relative to the working directory's DMS folder.
        /// </summary>
        public static void RepathDatashortcuts(this DataShortcutProject prj)
        {
            IList<DataShortcutRefInfo> refInfos = prj.GetReferenceInformation();
            var fs = new Dictionary<string, string>();
            //alignment datashortcuts must be first
            foreach (var ds in prj.Items.OrderBy(d=>d.Type))
            {
                // Shortcuts whose model id is duplicated are left untouched, because the
                // MasterModelID lookup below would give each of them the same first matching
                // entry.
                if (prj.IsModelIdDuplicated(ds.ModelId))
                {
                    continue;
                }
                DataShortcutRefInfo matchingRefInfo = refInfos.FirstOrDefault(refInfo => refInfo.MasterModelID == ds.ModelId);
                // With no matching entry, any ReferenceODMAID the shortcut already had is kept and
                // still used for repathing.
                if (matchingRefInfo != null)
                {
                    ds.ReferenceODMAID = matchingRefInfo.ReferenceODMAID;
                }

                if (!string.IsNullOrEmpty(ds.ReferenceODMAID))
                {
                    var newPath = ((DmsApi.Interfaces.IPathOperations)Dms.Provider).PathFromOdmaId(ds.ReferenceODMAID);
                    // Keyed by the old filename, and only the first new path seen for it is
                    // recorded; later shortcuts with the same old name are still repathed.
                    if (!fs.ContainsKey(ds.Filename))
                    {
                        fs.Add(ds.Filename, newPath);
                    }
                    ds.Filename = newPath;
                    // The provider may return an empty path, and GetFullPath would throw on it, so
                    // DWGRelPath then keeps its old value.
                    if (!string.IsNullOrEmpty(ds.Filename))
                    {
                        ds.DWGRelPath = DataShortcutProject.GetRelativePathForDMSDocument(System.IO.Path.GetFullPath(ds.Filename));
                    }
                }
            }

            // Exact string match against old filenames; a parent path with no recorded mapping is
            // left as it was.
            foreach (var ds in prj.Items.Where(d=>!string.IsNullOrEmpty(d.ParentAlignmentPath)))
            {
                if (fs.TryGetValue(ds.ParentAlignmentPath, out var rf))
                {
                    ds.ParentAlignmentPath = rf;
                }
            }

            // Group 2 or 3 captures a "dms"+5-digit or "d"+7-digit folder, and group 4 an optional
            // "\ver"+5-digit subfolder. For example, "C:\w\dms12345\ver00002\sub" gives dmss
            // "..\dms12345\ver00002".
            var dmsFolderRe = new Regex(@"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?(\\.*)?");
            var matchDms = dmsFolderRe.Match(prj.WorkingDirectory.Folder);
            if (matchDms.Success)
            {
                var dmss = @"..\";
                // An unmatched group has an empty Value, so a folder without a version part simply
                // adds nothing here.
                dmss += matchDms.Groups[2].Success ? matchDms.Groups[2].Value : matchDms.Groups[3].Value;
                dmss += matchDms.Groups[4].Value;

                // Only shortcuts not repathed in the first pass are touched. In the example above,
                // ".\a.dwg" becomes "..\dms12345\ver00002\a.dwg" because Substring(1) keeps the
                // leading backslash.
                foreach (var ds in prj.Items.Where(d=>string.IsNullOrEmpty(d.ReferenceODMAID)))
                {
                    if (ds.DWGRelPath.StartsWith(@".\"))
                    {
                        ds.DWGRelPath = dmss + ds.DWGRelPath.Substring(1);
                    }
                }
            }
        }
        
        /// <summary>
        /// The shortcut itself is excluded by Guid. Every other item in its project that passes
        /// IsSameSource is returned.
        /// </summary>
        public static List<DataShortcut> GetDatashortcutsWithSameSource(this DataShortcut ds)
        {
            return ds.Project.Items.Where(d => d.Guid != ds.Guid).Where(d => d.IsSameSource(ds)).ToList();
        }
        /// <summary>
        /// The project comes from the first input item, and every input Guid is excluded. An item
        /// matching several inputs is added only once. Empty input returns an empty list.
        /// </summary>
        public static List<DataShortcut> GetDatashortcutsWithSameSource(this IEnumerable<DataShortcut> dss)
        {
            var res = new List<DataShortcut>();
            // Materialised once, because the input is enumerated several times below.
            IList<DataShortcut> l = dss as IList<DataShortcut> ?? dss.ToList();
            if (!l.Any())
            {
                return res;
            }
            var guids = l.Select(d => d.Guid).ToList();
            foreach (var d in l.First().Project.Items)
            {
                if (!guids.Contains(d.Guid) && l.Any(ds => d.IsSameSource(ds)))
                    res.Add(d);
            }
            return res;
        }
        
        /// <summary>
        /// Reduces the full path with GetFileNameWithDMSFolder and tests it as a suffix of
        /// DWGRelPath, so a relative and an absolute path to the same file can match. An empty path
        /// never matches.
        /// </summary>
        private static bool IsPathToSameSource(this DataShortcut ds, string oldFullPath)
        {
            if (string.IsNullOrEmpty(oldFullPath))
            {
                return false;
            }
            var d = DataShortcutProject.GetFileNameWithDMSFolder(oldFullPath);
            if (ds.DWGRelPath.EndsWith(d))
            {
                return true;
            }
            return false;
        }
        public static List<DataShortcut> GetChildrenDatashortcut(this DataShortcut ds)
        {
            var children = new List<DataShortcut>();
            // Only alignment shortcuts can have children.
            if(ds.Type!=DataShortcutType.Alignments) return children;
            // A child must point back through its geometry file name or parent path, and must also
            // match either both handles or the alignment name. && binds tighter than || here.
            children = ds.Project.Items.Where(d=>(ds.IsPathToSameSource(d.ParentAlignmentGeometryFileName)||ds.IsPathToSameSource(d.ParentAlignmentPath)) && 
                (d.ParentHandleLow == ds.HandleLow && d.ParentHandleHigh == ds.HandleHigh || d.ParentAlignmentName == ds.Name))
                .ToList();
            return children;
        }

        /// <summary>
        /// Results are concatenated per input, so a child of several inputs appears more than once.
        /// </summary>
        public static List<DataShortcut> GetChildrenDatashortcut(this IEnumerable<DataShortcut> dss)
        {
            var children = new List<DataShortcut>();
            foreach (var ds in dss)
            {
                children.AddRange(GetChildrenDatashortcut(ds));
            }
            return children;
        }

        /// <summary>
        /// Each shortcut is relinked to ds's ODMA id with failIfnoRelation false, so missing
        /// reference entries are created. Per-item results are discarded.
        /// </summary>
        public static void SetSourceBy(this IEnumerable<DataShortcut> dss, DmsApi.Storage.DmsDocument doc, DataShortcut ds)
        {
            foreach (var d in dss)
            {
                RelinkDatashortToSource(doc, d, ds.ReferenceODMAID, false);
            }
        }

        public static void SetParentBy(this DataShortcut d, DataShortcut ds)
        {
            d.SetParent(ds);
        }

        public static void SetParentBy(this IEnumerable<DataShortcut> dss, DataShortcut ds)
        {
            foreach (var d in dss)
            {
                SetParentBy(d, ds);
            }
        }

        /// <summary>
        /// Mirrors GetChildrenDatashortcut from the child side. It prefers the geometry file name
        /// and falls back to ParentAlignmentPath. It returns the first alignment whose handles or
        /// name match and whose DWGRelPath ends with that name, or null.
        /// </summary>
        public static DataShortcut GetParent(this DataShortcut d)
        {
            var fn = DataShortcutProject.GetFileNameWithDMSFolder(d.ParentAlignmentGeometryFileName);
            if (string.IsNullOrEmpty(fn))
            {
                fn = DataShortcutProject.GetFileNameWithDMSFolder(d.ParentAlignmentPath);
            }
            if (string.IsNullOrEmpty(fn)) return null;
            foreach (var ds in d.Project.Items)
            {
                if (ds.Type != DataShortcutType.Alignments) continue;
                if (!(d.ParentHandleLow == ds.HandleLow && d.ParentHandleHigh == ds.HandleHigh || d.ParentAlignmentName == ds.Name))
                {
                    continue;
                }
                if (ds.DWGRelPath.EndsWith(fn)) return ds;
            }
            return null;
        }

        /// <summary>
        /// Keeps input order, drops unresolved parents and keeps duplicates.
        /// </summary>
        public static List<DataShortcut> GetParent(this IEnumerable<DataShortcut> dss)
        {
            return dss.Select(d => d.GetParent()).Where(p => p != null).ToList();
        }
        
        /// <summary>
        /// Keeps Filename and DWGRelPath consistent. Unlike RepathDatashortcuts, the path is not
        /// passed through GetFullPath first.
        /// </summary>
        public static void SetSourceFileName(this DataShortcut ds, string filename)
        {
            ds.Filename = filename;
            ds.DWGRelPath = DataShortcutProject.GetRelativePathForDMSDocument(ds.Filename);
        }
        public static string GetIdString(this RelationViewItem rvi)
        {
            // Concatenated without separators to form a single key from Guid, name and project ID.
            return rvi.DsInfo.Guid.ToString() + rvi.DataShortcutName + rvi.DsInfo.Project.ID;
        }

        public static bool RemoveDatashortcutFromSet(this DmsApi.Storage.DmsDocument doc, DataShortcut ds)
        {
            return doc.References.Remove((ulong)ds.ModelId);
        }
        
        /// <summary>
        /// The shortcut's ODMA id is set before the lookup. An existing reference found by element
        /// id has its Odmaid updated. Otherwise the call returns false when failIfnoRelation is
        /// set, or builds a new entry from RefInfo. The file path is then re-resolved, and the
        /// result of Update or Add is returned.
        /// </summary>
        public static bool RelinkDatashortToSource(this DmsApi.Storage.DmsDocument doc, DataShortcut ds, string sourceOdma, bool failIfnoRelation = false)
        {
            ds.ReferenceODMAID = sourceOdma;
            var refInfo = ds.RefInfo;
            var rexRef = doc.References.Find(refInfo.RefElmID);
            bool raletionIsExists = rexRef != null;
            if (raletionIsExists)
            {
                rexRef.Odmaid = sourceOdma;
            }
            else
            {
                if (failIfnoRelation)
                {
                    return false;
                }
                rexRef = new DmsApi.ReferenceInformation
                {
                    Odmaid = sourceOdma, ElementID = refInfo.RefElmID,
                    ModelId = refInfo.ModelID,
                    MasterModelId = refInfo.MasterModelID
                };
            }
            ds.SetSourceFileName(((DmsApi.Interfaces.IPathOperations)Dms.Provider).PathFromOdmaId(sourceOdma));
            return raletionIsExists ? doc.References.Update(rexRef) : doc.References.Add(rexRef);
        }

        public static void RebrowseToSource(this DatashortcutViewModel ds, string odmaid)
        {
            // Uses the default failIfnoRelation false, so a missing reference entry is added.
            ds.ProjectViewModel.Document.RelinkDatashortToSource(ds.DataShortcut, odmaid);
        }

        /// <summary>
        /// The new entry takes its ODMA id from RefInfo, not from the shortcut's own
        /// ReferenceODMAID.
        /// </summary>
        public static bool AddDatashortcutToSet(this DmsApi.Storage.DmsDocument doc, DataShortcut ds)
        {
            var refInfo = ds.RefInfo;
            DmsApi.ReferenceInformation rexRef = new DmsApi.ReferenceInformation
                {
                    Odmaid = refInfo.ReferenceODMAID, ElementID = refInfo.RefElmID,
                    ModelId = refInfo.ModelID,
                    MasterModelId = refInfo.MasterModelID
                };
            return doc.References.Add(rexRef);
        }
        
        /// <summary>
        /// Duplicates are removed first. The ".CivilDSProj" suffix test is case-sensitive.
        /// </summary>
        public static List<string> GetOdmaIdsOfUsedProjects(this IEnumerable<string> odmaIds)
        {
            var res = new List<string>();
            foreach (var odmaid in odmaIds.Distinct())
            {
                if (Dms.Provider.DocumentInfo.GetFileName(odmaid).EndsWith(".CivilDSProj"))
                {
                    res.Add(odmaid);
                }
            }
            return res;
        }

        /// <summary>
        /// Returns the text after the last backslash, up to the first "?". For example,
        /// "pw:\\srv\a\b.dgn?x=1" gives "b.dgn", and a moniker with no backslash starts at index 0.
        /// </summary>
        public static string GetFileName(this string moniker)
        {
            int start = moniker.LastIndexOf(@"\") + 1;
            var length = moniker.IndexOf("?") < 0 ? moniker.Length - start : moniker.IndexOf("?") - start;
            return moniker.Substring(start, length);
        }
        
        /// <summary>
        /// Path methods can throw ArgumentException for invalid path characters, which yields an
        /// empty string instead.
        /// </summary>
        public static string GetShortFileName(this string filePath, bool noExtension=false)
        {
            try
            {
                return RemovePwFilePrefixes(noExtension
                    ? System.IO.Path.GetFileNameWithoutExtension(filePath)
                    : System.IO.Path.GetFileName(filePath));
            }
            catch (ArgumentException)
            {
                return string.Empty;
            }
        }

        public static string RemovePwFilePrefixes(this string fileName)
        {
            // "dms_deleted." is 12 characters, so "dms_deleted.a.dwg" becomes "a.dwg". The test is
            // case-sensitive.
            if (!string.IsNullOrEmpty(fileName) && fileName.StartsWith("dms_deleted."))
            {
                return fileName.Substring(12);
            }
            return fileName;
        }

        public static bool IsExistingMoniker(this string moniker)
        {
            if (string.IsNullOrEmpty(moniker)) return false;
            // The localised undefined placeholder counts as no moniker.
            if (moniker == Localisation._undefined_) return false;
            return true;
        }

        public static string GetMoniker(this string odmaid)
        {
            return Dms.Provider.DocumentInfo.GetMoniker(odmaid);
        }

        /// <summary>
        /// Returns an empty string when the id refers to the latest version, Localisation.Initial
        /// when its version name is empty, and otherwise the version name.
        /// </summary>
        public static string GetVersionName(this string odmaid)
        {
            var lv = Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
            var vname = Dms.Provider.DocumentInfo.GetVersion(odmaid);
            if (lv == vname) return "";
            if (string.IsNullOrEmpty(vname))
            {
                return Localisation.Initial;
            }
            return vname;
        }

        public static string GetVersionSuffix(this string odmaid)
        {
            // A version named "2" yields " (2)"; the latest version yields an empty suffix.
            var v = GetVersionName(odmaid);
            if (!string.IsNullOrEmpty(v))
            {
                return string.Format(" ({0})", v);
            }
            return string.Empty;
        }
        
        /// <summary>
        /// True exactly when GetVersionName would not take its early empty return.
        /// </summary>
        public static bool IsVersion(this string odmaid)
        {
            var lv = Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
            var vname = Dms.Provider.DocumentInfo.GetVersion(odmaid);
            return lv != vname;
        }

        public static string GetDatasource(this string odmaid)
        {
            // Returns the text after the first "!C", so "x!Cabc" gives "abc", or null when the
            // marker is absent.
            var sps2 = odmaid.IndexOf("!C");
            if (sps2 > -1)
            {
                return odmaid.Substring(sps2 + 2);
            }
            return null;
        }
        
        public static bool IsInDatasource(this string odmaid, string datasource)
        {
            // An id without a "!C" marker yields null and so never equals a non-null datasource.
            if (datasource == null) return false;
            return odmaid.GetDatasource() == datasource;
        }
        
        /// <summary>
        /// The first non-empty field of d that equals ds's field decides. Empty values never count
        /// as a match.
        /// </summary>
        public static bool IsSameSource(this DataShortcut d, DataShortcut ds)
        {
            if (d==null || ds==null) return false;
            if (!string.IsNullOrEmpty(d.ReferenceODMAID) && d.ReferenceODMAID == ds.ReferenceODMAID) return true;
            if (!string.IsNullOrEmpty(d.Filename) && d.Filename == ds.Filename) return true;
            if (!string.IsNullOrEmpty(d.DWGRelPath) && d.DWGRelPath == ds.DWGRelPath) return true;
            return false;
        }
        
        public static void Search(this DmsApi.Folder f, string filename, List<string> foundDocuments)
        {
            // Compares names case-insensitively under the current culture, then recurses
            // depth-first, appending ids to the caller's list.
            var r = f.Documents.Where(d => string.Compare(d.FileName, filename, StringComparison.CurrentCultureIgnoreCase) == 0).ToList();
            foundDocuments.AddRange(r.Select(d=>d.OdmaId));
            foreach (var subf in f.Folders)
            {
                subf.Search(filename, foundDocuments);
            }
        }
        
        public static bool HaveNamedFolder(this DataShortcut ds)
        {
            return ds.Folder != null && !string.IsNullOrEmpty(ds.Folder.Name);
        }
        
        /// <summary>
        /// Empty when the folder is missing or unnamed; otherwise the localised prefix plus the
        /// folder name.
        /// </summary>
        public static string FolderUISuffix(this DataShortcut ds)
        {
            if (!ds.HaveNamedFolder()) return "";
            return Localisation.nFolder + ds.Folder.Name;
        }
        
        public static string FolderUISuffix(this RelationViewItem rvi)
        {
            if (!string.IsNullOrEmpty(rvi.DsFolderName))
            {
                return Localisation.nFolder + rvi.DsFolderName;
            }
            return "";
        }
    }
}
