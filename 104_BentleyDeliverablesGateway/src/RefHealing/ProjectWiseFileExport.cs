/*
 * Exports the ProjectWise-hosted files of an outgoing package into a local folder tree that
 * mirrors the package folders, then reports where each package item was written. Export builds one
 * ExportInfo per Document or Reference item through GetGiveOutOperationInfo, resolves their URLs
 * to ProjectWise documents, and hands the same info objects to a PwGiveOutContext keyed by
 * document GUID. Only Document items are downloaded, with their references included, and
 * ProjectWise calls back into the context to pick each file's directory, decide whether a local
 * file can be reused, and rewrite reference paths relative to the referencing file. Export sets
 * IsFetched on the shared objects and the context reads it, so both sides see the same progress.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

using BTSTypes;
using ProjectWise;
using Bentley.Deliverables.Gateway.Properties;

namespace Bentley.Deliverables.Gateway.RefHealing
{
    internal static class ProjectWiseFileExport
    {
        /// <summary>
        /// Returns a folder path to the given folder, without, however, including the root.
        /// For example, "root/2ndLevel/tlf" will return as "2ndLevel/tlf". If the simplifyHierarchy field is
        /// true then the whole folder path will return as a single hashed string instead of the original string
        /// </summary>
        private static string GetRelativePath(OutgoingPackageFolder folder, bool simplifyHierarchy)
        {
            // get the folder path, removing the root
            var folderPath = new Stack<string>();
            // Walks up toward the top folder, pushing each name; the loop stops when ParentFolder
            // is null, so the top folder itself is not pushed here.
            for (; folder.ParentFolder != null; folder = folder.ParentFolder)
            {
                folderPath.Push(folder.Name);
            }
            // A top folder whose type isn't Root keeps its name as the first segment; a Root
            // folder is left out.
            if (folder.Type != BRIRIBEX.Model.Enum.PackageFolderType.Root)
            {
                // assuming a package structure, we're not gonna output root folder in path
                folderPath.Push(folder.Name);
            }

            // Capacity is the sum of the name lengths plus one separator per name, which is the
            // exact length of the joined string.
            var sbPath = new StringBuilder(folderPath.Sum((name) => name.Length) + folderPath.Count);
            // Example: root → A → B pops as A, then B, giving "A\B\", always with a trailing
            // backslash; the root folder itself yields an empty path.
            foreach (string part in folderPath)
            {
                sbPath.Append(part);
                sbPath.Append('\\');
            }
            // With simplifyHierarchy the whole path collapses to the decimal text of its string
            // hash code, a single segment with no separator, so each distinct folder path maps to
            // one flat subfolder under the export root.
            if (!simplifyHierarchy)
            {
                // no simplification, return the entire path
                return sbPath.ToString();
            }
            else
            {
                // simplification case, return a single hashed string
                return sbPath.ToString().GetHashCode().ToString();
            }
        }

        /// <summary>
        /// Per-item export data: PwGiveOutContext reads the base SubFolder, FileName and IsFetched,
        /// while Url, Document, PackageItemId and IsReference are used only on the export side.
        /// </summary>
        private class ExportInfo : PwGiveOutContext.PwGiveOutInfo
        {
            public string Url;
            /// <summary>
            /// Left unset when the entry is built and filled in afterwards from the resolved URL;
            /// it then becomes the dictionary key.
            /// </summary>
            public DocumentId Document;
            public Guid PackageItemId;
            public bool IsReference;
        }

        /// <summary>
        /// Returns a dictionary of DocumentId keyed PwGiveOutInfo, extracted from the given package. Throws
        /// if the package is invalid.
        /// </summary>
        private static Dictionary<DocumentId, ExportInfo> GetGiveOutOperationInfo(OutgoingPackage package, bool simplifyHierarchy)
        {
            List<ExportInfo> exportInfoList = new List<ExportInfo>();

            foreach (var folder in package.Folders)
            {
                foreach (var item in folder.Items)
                {
                    // Items with no origin file, or whose file doesn't come from ProjectWise, are
                    // skipped, so they are absent from the export and from the final fetched
                    // check.
                    if (item.OriginFile == null || item.OriginFile.SourceType != BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal)
                        continue;

                    // Documents and references produce identical entries apart from IsReference;
                    // any other item type aborts the whole export.
                    switch (item.Type)
                    {
                        case BRIRIBEX.Model.Enum.PackageItemType.Document:
                            exportInfoList.Add(new ExportInfo
                            {
                                Url = item.OriginFile.Url,
                                IsReference = false,
                                SubFolder = GetRelativePath(folder, simplifyHierarchy),
                                FileName = item.OriginFile.Name,
                                PackageItemId = item.Id
                            });
                            break;
                        case BRIRIBEX.Model.Enum.PackageItemType.Reference:
                            exportInfoList.Add(new ExportInfo
                            {
                                Url = item.OriginFile.Url,
                                IsReference = true,
                                SubFolder = GetRelativePath(folder, simplifyHierarchy),
                                FileName = item.OriginFile.Name,
                                PackageItemId = item.Id
                            });
                            break;
                        default:
                            throw new Exception(Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_Unknown_package_item_type);
                    }
                }
            }

            // Resolves all URLs to ProjectWise document ids in one call, skipping local-path and
            // datasource conversion.
            var documentIds = Moniker.CreateFrom(exportInfoList.Select(x => x.Url).ToArray(), Moniker.ResourceType.Document, Moniker.ConversionFlags.SkipLocalPath | Moniker.ConversionFlags.SkipDatasource).Select(x => x.Document).ToArray();

            // A shorter result means some URL didn't resolve; since documents are paired with
            // entries by position, the counts must match before the loop below runs.
            if (documentIds.Length != exportInfoList.Count)
                throw new Exception(Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_One_or_more_documents_are_unavailable_for_packing);

            int documentIndex = 0;
            // The pairing is positional: the i-th resolved document goes to the i-th entry, so the
            // mapping is right only if the result keeps input order.
            foreach (var info in exportInfoList)
                info.Document = documentIds[documentIndex++];

            // Two items that resolve to equal DocumentId keys make ToDictionary throw
            // ArgumentException.
            return exportInfoList.ToDictionary(k => k.Document, v => v);
        }

        /// <summary>
        /// One exported file: the package item it belongs to, the document's persistent GUID, and
        /// the local path ProjectWise reported.
        /// </summary>
        public class Result
        {
            public Result(Guid id, Guid pw, string path)
            {
                PackageItemId = id;
                PwGuid = pw;
                Path = path;
            }

            public Guid PackageItemId { get; private set; }
            public string Path { get; private set; }
            public Guid PwGuid { get; private set; }
        }

        /// <summary>
        /// Requires exportPath to exist already. Returns one Result per fetched entry, in the order
        /// download locations were reported, and throws if any entry, document or reference, never
        /// arrived.
        /// </summary>
        public static List<Result> Export(ILogContext logScope, Datasource ds, string exportPath, OutgoingPackage package, bool simplifyHierarchy)
        {
            if (!Directory.Exists(exportPath))
                throw new Exception(Resources.ProjectWiseFileExport_Export_Give_out_directory_must_exist);

            var fileInfo = GetGiveOutOperationInfo(package, simplifyHierarchy);

            List<Result> exportInfoResults = new List<Result>();

            logScope.Log("new PwGiveOutContext");
            // The context gets the same ExportInfo objects, re-keyed by persistent GUID, so flags
            // set in this loop are visible to its callbacks; disposing it releases any COM
            // instances cached during the downloads.
            using (var context = new PwGiveOutContext(exportPath, fileInfo.ToDictionary(k => k.Value.Document.PersistentId, v => (PwGiveOutContext.PwGiveOutInfo)v.Value)))
            {
                IEnumerable<ProjectWise.CheckOutLocation.Properties> coLocations = null;
                foreach (var myPair in fileInfo)
                {
                    var givoutInfo = myPair.Value;
                    // References are never downloaded on their own; they must arrive through the
                    // IncludeReferences fetch of a document that points at them, or the final
                    // check throws.
                    if (givoutInfo.IsReference)
                        continue;

                    logScope.Log("ds.Documents.Download {0}", new object[] { myPair.Value.Document.PersistentId });
                    // ForceOverwrite replaces existing local files; coLocations receives the
                    // locations written by this call, for the document and its references.
                    ds.Documents.Download(givoutInfo.Document, out coLocations, Documents.FetchFlags.IncludeReferences | Documents.FetchFlags.ForceOverwrite, exportPath, context);
                    foreach (var location in coLocations)
                    {
                        ExportInfo outInfo;
                        // Locations for documents outside the package are ignored.
                        if (!fileInfo.TryGetValue(location.Document, out outInfo))
                            continue;

                        // A reference shared by several documents is reported by each download;
                        // the flag keeps it to one Result and also tells the context to reuse the
                        // file already fetched.
                        if (outInfo.IsFetched)
                            continue;

                        outInfo.IsFetched = true;
                        // Forward slashes in the reported directory become backslashes before the
                        // file name is appended.
                        exportInfoResults.Add(new Result(outInfo.PackageItemId, outInfo.Document.PersistentId, Path.Combine(location.LocalDirectory.Replace('/', '\\'), location.LocalFileName)));
                    }
                }
            }

            // verify all go files were fetched
            if (fileInfo.Select(entry => entry.Value).Any(gi => !gi.IsFetched))
                throw new Exception(Resources.ProjectWiseFileExport_Export_Not_every_file_was_fetched_from_server);

            return exportInfoResults;
        }
    }

    /// <summary>
    /// Callback object for ProjectWise downloads: places each known document under rootPath plus
    /// its SubFolder, reports which files may be reused, rewrites reference paths between known
    /// documents, and holds COM instances for the length of the operation.
    /// </summary>
    internal class PwGiveOutContext : IReferenceUpdateContext, IFileFetchContext, IOperationScopedCache, IDisposable
    {
        public class PwGiveOutInfo
        {
            public string SubFolder;
            public string FileName;
            /// <summary>
            /// Set by Export once a file appears in a download result; read here to allow reuse.
            /// </summary>
            public bool IsFetched;
        }

        private readonly Dictionary<Guid, PwGiveOutInfo> m_documentGuidToInfo;
        private readonly string m_rootPath;

        public PwGiveOutContext(string rootPath, Dictionary<Guid, PwGiveOutInfo> documentGuidToInfo)
        {
            m_rootPath = rootPath;
            m_documentGuidToInfo = documentGuidToInfo;
        }

        void IReferenceUpdateContext.OnConfirmNeedToUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref bool needUpdate)
        {
            // Asks for a path update only when the reference targets a different document that is
            // part of the export; otherwise needUpdate keeps the value ProjectWise passed in.
            if (refInfo.refDocGuid == docGuid || !m_documentGuidToInfo.ContainsKey(refInfo.refDocGuid))
                return;

            needUpdate = true;
        }

        void IReferenceUpdateContext.OnUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref string path)
        {
            if (refInfo.refDocGuid == docGuid)
                return;

            PwGiveOutInfo docInfo;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out docInfo))
                return;

            PwGiveOutInfo refDocInfo;
            if (!m_documentGuidToInfo.TryGetValue(refInfo.refDocGuid, out refDocInfo))
                return;

            // two documents' files may reside in complicated levels of subfolders, must create relative path

            if (docInfo.SubFolder.Length < 1)
            {
                // A referencing file at the export root reaches the reference by the reference's
                // subfolder plus file name.
                path = System.IO.Path.Combine(refDocInfo.SubFolder, refDocInfo.FileName);
                return;
            }

            // Splits on the platform separator, which on Windows is the backslash GetRelativePath
            // appends; the empty entry after the trailing separator is dropped.
            string[] docFolders = docInfo.SubFolder.Split(new[] { System.IO.Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
            string[] refDocFolders = refDocInfo.SubFolder.Split(new[] { System.IO.Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
            int docFolderIndex = 0, refDocFolderIndex = 0;
            // Skips the leading folders the two paths share, compared case-insensitively.
            for (; docFolderIndex < docFolders.Length && refDocFolderIndex < refDocFolders.Length; docFolderIndex++, refDocFolderIndex++)
            {
                if (string.Compare(docFolders[docFolderIndex], refDocFolders[refDocFolderIndex], StringComparison.OrdinalIgnoreCase) != 0)
                    break;
            }

            string relativeFolderPath = "";
            // Example: document "A\B\" and reference "A\C\" share A; one ".." climbs out of B,
            // then C is appended, giving "..\C\" plus the file name.
            for (; docFolderIndex < docFolders.Length; docFolderIndex++)
            {
                relativeFolderPath = System.IO.Path.Combine(relativeFolderPath, "..");
            }
            for (; refDocFolderIndex < refDocFolders.Length; refDocFolderIndex++)
            {
                relativeFolderPath = System.IO.Path.Combine(relativeFolderPath, refDocFolders[refDocFolderIndex]);
            }

            path = System.IO.Path.Combine(relativeFolderPath, refDocInfo.FileName);
        }

        void IFileFetchContext.OnCheckForDocumentFileReuse(ref Guid docGuid, int folderId, int documentId, out bool reuseExistingFile)
        {
            PwGiveOutInfo docInfo;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out docInfo))
            {
                // Files not in the export map are reported as reusable and are not re-fetched.
                reuseExistingFile = true;
                return;
            }

            // Known files are downloaded again until Export marks them fetched.
            reuseExistingFile = docInfo.IsFetched;
        }

        void IFileFetchContext.OnConfirmLocationForDocumentFile(ref Guid docGuid, int folderId, int documentId, ref string directory, ref string fileName)
        {
            PwGiveOutInfo docInfo;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out docInfo))
                return;

            // Only directory is changed; fileName keeps the value ProjectWise proposed.
            directory = System.IO.Path.Combine(m_rootPath, docInfo.SubFolder);
        }

        /// <summary>
        /// COM objects cached per GUID for the life of this context and released in Dispose.
        /// </summary>
        readonly Dictionary<Guid, object> m_cachedInstances = new Dictionary<Guid, object>();

        void IOperationScopedCache.CacheInstance(ref Guid uniqueId, object instance)
        {
            object existing;
            if (m_cachedInstances.TryGetValue(uniqueId, out existing))
            {
                // Replacing an entry releases the instance stored earlier under the same id.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(existing);
            }
            m_cachedInstances[uniqueId] = instance;
            // Takes an extra native reference on the stored instance's IUnknown.
            System.Runtime.InteropServices.Marshal.AddRef(System.Runtime.InteropServices.Marshal.GetIUnknownForObject(instance));
        }

        void IOperationScopedCache.GetCachedInstance(ref Guid uniqueId, out object instance)
        {
            // Leaves instance null when the id isn't cached.
            m_cachedInstances.TryGetValue(uniqueId, out instance);
        }

        public void Dispose()
        {
            // Releases each cached instance once and empties the cache, so a second Dispose
            // releases nothing.
            foreach(var list in m_cachedInstances.Values)
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(list);
            }
            m_cachedInstances.Clear();

            GC.SuppressFinalize(this);
        }
    }
}
