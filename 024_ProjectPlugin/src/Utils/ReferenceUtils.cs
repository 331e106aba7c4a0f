/*
 * Maps the external links and point clouds of a Revit document onto items of a Project, compares
 * attachment lists, and regenerates .rvt files from IFC attachments. GetReferencesForProject
 * collects each link's user-visible path and passes it to GetAttachment. GetAttachment matches
 * that path against active project items whose parent folder maps to a local folder.
 * GetReferencesForDocument returns the attachments already recorded on the document's project
 * item, and AreSame compares such a list with a collected one. RecreateIfcAttachments writes an
 * IFC file's companion at the IFC path plus ".rvt", the same suffix GetReferencesForProject strips
 * back off to find the IFC item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;


using Exception = System.Exception;
using View = Autodesk.Revit.DB.View;
using System.IO;
using PwdiProject;
using SolriLia;
using ProjectPlugin.IntegratedCmdHandlers;

namespace ProjectPlugin.Utils
{
    public static class ReferenceUtils
    {
        /// <summary>
        /// Extensions are tested as substrings of this concatenated string, so ".ifc", ".ifczip"
        /// and ".ifcxml" each match after lowercasing.
        /// </summary>
        private const string IFCExtensions = ".ifc.ifczip.ifcxml";
        /// <summary>
        /// Returns null when the path lacks a file name or directory, when no mapped folder fits
        /// the directory, or when no active item there matches the file name.
        /// </summary>
        public static Attachment GetAttachment(this Project project, string path, ElementId elmId)
        {
            var fileName = Path.GetFileName(path);
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            var dir = Path.GetDirectoryName(path);
            if (string.IsNullOrEmpty(dir))
            {
                return null;
            }

            // Only items with a document and a non-empty mapped local folder are candidates. The
            // later lookups read ParentFolder.MappedLocalFolder and Document.FileName without null
            // checks and rely on this filter.
            var itmByFolder = project.ItemsFlat.Where(itm => itm.ParentFolder != null && itm.ParentFolder.UsesMappedLocalFolder && itm.Document != null && !string.IsNullOrEmpty(itm.ParentFolder.MappedLocalFolder)).ToList();
            // The first attempt is an exact, case-insensitive match of the mapped folder, with
            // trailing slashes removed, against the path's directory.
            var items = itmByFolder.Where(itm => itm.ParentFolder.MappedLocalFolder.TrimEnd('\\', '/').Equals(dir, StringComparison.InvariantCultureIgnoreCase)).ToList();
            if (!items.Any())
            {
                if (!Path.IsPathRooted(path))
                {
                    // A relative directory such as "..\Links" is trimmed to "Links" and matched as
                    // a suffix of the mapped folder. Folders of three characters or fewer, like
                    // "C:\", are excluded.
                    dir = dir.Trim('.', '\\', '/');
                    items = itmByFolder.Where(itm => itm.ParentFolder.MappedLocalFolder.Length > 3 && itm.ParentFolder.MappedLocalFolder.EndsWith(dir, StringComparison.OrdinalIgnoreCase)).ToList();
                }
                else
                {
                    // For a rooted path, the mapped folder minus its first two characters
                    // ("C:\Models" becomes "\Models") must end the directory, so a different drive
                    // letter still matches.
                    items = itmByFolder.Where(itm => itm.ParentFolder.MappedLocalFolder.Length > 3 && dir.ToLower().EndsWith(itm.ParentFolder.MappedLocalFolder.Substring(2).ToLower()) ).ToList();
                }

                if (!items.Any())
                {
                    return null;
                }
            }

            // The file name may equal either the item's name or its document's file name, compared
            // after lowercasing; the first active match wins.
            var item = items.Where(itm => itm.IsActive).FirstOrDefault(itm => itm.Name.ToLower() == fileName.ToLower() || itm.Document.FileName.ToLower() == fileName.ToLower());
            if (item == null)
            {
                return null;
            }


            // Casting through uint keeps the 32-bit pattern of the element id, so -1 becomes
            // 4294967295 instead of a sign-extended ulong.
            return new Attachment { ProjectItem = item, AttachmentId = (ulong)(uint)elmId.IntegerValue, AttachmentType = item.Type, Name = item.Name, Tag = elmId };
        }

        public static List<Attachment> GetReferencesForProject(this Document doc, Project project)
        {
            var attachs = new List<Attachment>();
            foreach (var elmId in ExternalFileUtils.GetAllExternalFileReferences(doc))
            {
                var extFile = ExternalFileUtils.GetExternalFileReference(doc, elmId);
                if (extFile == null)
                {
                    continue;
                }

                var externalModelPath = extFile.GetAbsolutePath();
                if (externalModelPath == null)
                {
                    continue;
                }

                var modelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(externalModelPath);
                if (modelPath == null)
                {
                    continue;
                }

                var pi = project.GetAttachment(modelPath, elmId);
                if (pi != null)
                {
                    attachs.Add(pi);
                }
                else
                {
                    // A link to "model.ifc.rvt" that matches no item is retried as "model.ifc"
                    // when the shortened name ends with an extension AttachIfcCommand supports.
                    if (modelPath.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase))
                    {
                        var ifcPath = modelPath.Remove(modelPath.Length - ".rvt".Length);
                        if (AttachIfcCommand.SupportedExtList.Any(ext => ifcPath.EndsWith(ext, StringComparison.OrdinalIgnoreCase)))
                        {
                            var ifcItm = project.GetAttachment(ifcPath, elmId);
                            if (ifcItm != null)
                            {
                                attachs.Add(ifcItm);
                            }
                        }
                    }
                }
            }

            // A relative point cloud path is resolved against the host document's folder, and if
            // that finds nothing the unresolved path is tried. The point cloud is skipped when its
            // path is relative and the document has no saved path.
            foreach (PointCloudType pcType in new FilteredElementCollector(doc).OfClass(typeof(PointCloudType)))
            {
                var externalModelPath = pcType.GetPath();
                if (externalModelPath == null)
                {
                    continue;
                }

                var modelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(externalModelPath);
                if (string.IsNullOrEmpty(modelPath))
                {
                    continue;
                }

                var path = modelPath;
                if (!Path.IsPathRooted(modelPath))
                {
                    if (string.IsNullOrEmpty(doc.PathName))
                    {
                        continue;
                    }
                    var dir = Path.GetDirectoryName(doc.PathName);
                    if (string.IsNullOrEmpty(dir))
                    {
                        continue;
                    }
                    path = Path.Combine(dir, modelPath);

                }
                var pi = project.GetAttachment(path, pcType.Id);
                if (pi == null)
                {
                    pi = project.GetAttachment(modelPath, pcType.Id);
                }
                if (pi != null)
                {
                    attachs.Add(pi);
                }
            }

            return attachs;
        }
        public static List<Attachment> GetReferencesForDocument(this Project project, Document doc)
        {
            var path = doc.PathName;
            // For a workshared document, the central file's path is used when one is returned, so
            // the lookup targets the central model's item.
            if (doc.IsWorkshared)
            {
                var centralPath = Application.Instance.GetCentralFilePath(doc.PathName);
                if (!string.IsNullOrEmpty(centralPath))
                {
                    path = centralPath;
                }
            }

            var projItem = project.GetItemByPathAndFolder(path, FolderRole.MasterModels);
            if (projItem == null)
            {
                // Returns an empty list, not null, when no master-model item matches the path.
                return new List<Attachment>();
            }

            return projItem.Attachments;
        }

        /// <summary>
        /// Both lists are sorted by AttachmentId and compared pairwise on id and ProjectItem. Order
        /// therefore does not matter, but duplicate counts do, and a null argument throws.
        /// </summary>
        public static bool AreSame(this List<Attachment> this_, List<Attachment> other)
        {
            return this_.OrderBy(t => t.AttachmentId).SequenceEqual(other.OrderBy(t => t.AttachmentId), FunctionalComparer<Attachment>.Create((a, b) => a.AttachmentId == b.AttachmentId && a.ProjectItem == b.ProjectItem, a => a.AttachmentId.GetHashCode() ^ a.ProjectItem?.GetHashCode() ?? a.AttachmentId.GetHashCode()));
        }

        public static void RecreateIfcAttachments(this ProjectDocument projectDoc, List<Attachment> attachments, bool reCreate = false)
        {

            // Attachments without a project item are skipped, as are items with no mapped path, a
            // missing file or an extension outside IFCExtensions.
            var pis = attachments.Where(pi => pi.ProjectItem != null);
            foreach (var a in pis)
            {
                var path = projectDoc.GetMappedPath(a.ProjectItem, false, out bool _);
                if (string.IsNullOrEmpty(path))
                {
                    continue;
                }

                if (!File.Exists(path))
                {
                    continue;
                }

                var ext = Path.GetExtension(path);
                if (ext == null || !IFCExtensions.Contains(ext.ToLower()))
                {
                    continue;
                }

                // The generated file sits beside the source, so "a.ifc" gives "a.ifc.rvt". An
                // existing one is kept unless reCreate is true, in which case it is deleted and
                // regenerated.
                var rvtpath = path + ".rvt";
                if (File.Exists(rvtpath))
                {
                    if (!reCreate)
                    {
                        continue;
                    }
                    File.Delete(rvtpath);
                }
                // These options open the IFC as a reference, create only the link, and name the
                // output through RevitLinkFileName.
                IFCImportOptions options = new IFCImportOptions()
                {
                    Action = IFCImportAction.Open,
                    CreateLinkInstanceOnly = true,
                    ForceImport = true,
                    Intent = IFCImportIntent.Reference,
                    RevitLinkFileName = rvtpath
                };

                // The open, save and close run inside the scope of a
                // RaiseSkipEventsProcessingFlag, which is disposed after each file.
                using (var ss = new ClassicIntegration.RaiseSkipEventsProcessingFlag())
                {
                    // Any failure is logged as an error and the loop moves on to the next
                    // attachment.
                    try
                    {
                        var doc = Application.Instance.ApplicationServicesApp.OpenIFCDocument(path, options);
                        doc.SaveAs(rvtpath, new SaveAsOptions { OverwriteExistingFile = true });
                        // Closing with false discards changes; the .rvt has already been written
                        // by SaveAs.
                        doc.Close(false);
                    }
                    catch
                    {
                        PwdiProjectPresentation.Messages.Ump.Provider.WriteError("Failed to create .rvt for:" + path, true);
                    }
                }
            }
        }
    }
}
