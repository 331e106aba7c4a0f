/*
 * Exports the ProjectWise files of an outgoing package into a local directory and reports where
 * each package item was written. GetGiveOutOperationInfo flattens the package folders into
 * ExportInfo entries, resolves their URLs to documents and keys the entries by document. Export
 * then downloads each output document through the datasource, passing a PwGiveOutContext built
 * from those same entry objects. The context picks each file's target subfolder, decides whether
 * an already fetched file is reused, and rewrites references between exported files as relative
 * paths. IsFetched is the shared state: Export sets it as downloads report files, the context
 * reads it, and Export fails unless every entry ends up fetched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using BTSTypes = BRIRIBEX.Model.Types;
using BTSEnum = BRIRIBEX.Model.Enum;

namespace ProjectWise.Deliverables.Management.Client.Managed.RefHealing
{
    internal static class ProjectWiseFileExport
    {
        /// <summary>
        /// Builds the path from the package root down to folder, with a backslash after each name.
        /// Walking upward pushes names child first, so the stack enumerates them root first: C
        /// inside B inside an OUTBOX root gives "B\C\". An OUTBOX root adds nothing, so items
        /// directly in it get "", while a root of any other type adds its own name.
        /// </summary>
        private static string GetRelativePath(BTSTypes.OutgoingPackageFolder folder, bool simplifyHierarchy)
        {
            Stack<string> hierarchy = new Stack<string>();
            while (folder.ParentFolder != null)
            {
                hierarchy.Push(folder.Name);
                folder = folder.ParentFolder;
            }
            if (folder.Type != BTSEnum.PackageFolderType.OUTBOX)
            {
                hierarchy.Push(folder.Name);
            }
            // The capacity is the sum of the name lengths plus one backslash per name, which is
            // the exact final length.
            var estLength = hierarchy.Sum(name => name.Length);
            StringBuilder builder = new StringBuilder(estLength + hierarchy.Count);
            foreach (var name in hierarchy)
            {
                builder.Append(name);
                builder.Append('\\');
            }



            // With simplifyHierarchy the whole path is replaced by the decimal text of its string
            // hash, for example "-1234567". Each folder then maps to a single flat directory name,
            // and folders with equal paths share it.
            if (simplifyHierarchy)
            {
                return builder.ToString().GetHashCode().ToString();
            }

            else
            {
                return builder.ToString();
            }
            
        }

        /// <summary>
        /// Carries one package item through the export. As a PwGiveOutInfo, the same object is
        /// handed to PwGiveOutContext, so an IsFetched value set in Export is seen there.
        /// </summary>
        private class ExportInfo : PwGiveOutContext.PwGiveOutInfo
        {
            public string Url;

            public DocumentId Document;

            public Guid PackageItemId;

            public bool IsReference;
        }

        /// <summary>
        /// Only items whose origin file comes from ProjectWise are collected, and other items are
        /// skipped. An item type other than output or reference aborts the whole operation. The
        /// result is keyed by document, so two items resolving to equal documents make ToDictionary
        /// throw ArgumentException.
        /// </summary>
        private static Dictionary<DocumentId, ExportInfo> GetGiveOutOperationInfo(BTSTypes.OutgoingPackage package, bool simplifyHierarchy)
        {
            List<ExportInfo> exportInfo = new List<ExportInfo>();
            foreach (var folder in package.Folders)
            {
                foreach (var item in folder.Items)
                {
                    if (item.OriginFile == null)
                    {
                        continue;
                    }
                    if (item.OriginFile.SourceType != BTSEnum.FileSourceType.PROJECTWISE_FILE)
                    {
                        continue;
                    }
                    switch (item.Type)
                    {
                        case BTSEnum.PackageItemType.OUTPUT:
                            {
                                exportInfo.Add(new ExportInfo()
                                {
                                    Url = item.OriginFile.Url,
                                    IsReference = false,
                                    SubFolder = GetRelativePath(folder, simplifyHierarchy),
                                    FileName = item.OriginFile.Name,
                                    PackageItemId = item.Id
                                });

                                break;
                            }
                        case BTSEnum.PackageItemType.REFERENCE:
                            {
                                exportInfo.Add(new ExportInfo()
                                {
                                    Url = item.OriginFile.Url,
                                    IsReference = true,
                                    SubFolder = GetRelativePath(folder, simplifyHierarchy),
                                    FileName = item.OriginFile.Name,
                                    PackageItemId = item.Id
                                });

                                break;
                            }
                        default:
                            {
                                throw new Exception(Properties.Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_Unknown_package_item_type);
                            }
                    }
                }
            }
            var documents = Moniker.CreateFrom(exportInfo.Select(x => x.Url).ToArray(), Moniker.ResourceType.Document, Moniker.ConversionFlags.HandleElementSelection | Moniker.ConversionFlags.HandleDocumentBookmarks).Select(x => x.Document).ToArray();

            // A count mismatch means some URL did not resolve to a document. The check also keeps
            // the positional pairing below from indexing past the array.
            if (documents.Length != exportInfo.Count)
            {
                throw new Exception(Properties.Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_One_or_more_documents_are_unavailable_for_packing);
            }
            {
                int i = 0;
                foreach (var info in exportInfo)
                    info.Document = documents[i++];
            }

            return exportInfo.ToDictionary(
                k => k.Document,
                v => v);
        }
        /// <summary>
        /// Records where one exported item was written. PwGuid is its document's persistent id, and
        /// Path is the local directory joined with the file name, with forward slashes turned into
        /// backslashes.
        /// </summary>
        public class Result
        {
            public Result(Guid id, Guid pw, string path)
            {
                this.PackageItemId = id;
                this.PwGuid = pw;
                this.Path = path;
            }
            public Guid PackageItemId { get; private set; }
            public string Path { get; private set; }
            public Guid PwGuid { get; private set; }
        }
        /// <summary>
        /// The target directory must already exist. Only output items are downloaded. References
        /// are not fetched directly and count as done only when they appear in the file list
        /// returned for some download.
        /// </summary>
        public static List<Result> Export(ILogContext logScope, Datasource ds, string exportPath, BTSTypes.OutgoingPackage package, bool simplifyHierarchy)
        {
            if (!System.IO.Directory.Exists(exportPath))
            {
                throw new Exception(Properties.Resources.ProjectWiseFileExport_Export_Give_out_directory_must_exist);
            }
            var exportInfo = GetGiveOutOperationInfo(package, simplifyHierarchy);
            var result = new List<Result>();
            logScope.Log($"new {nameof(PwGiveOutContext)}");


            // The context is keyed by persistent id because its callbacks receive Guids. The using
            // block disposes it, releasing cached COM instances, when downloading ends or fails.
            using (PwGiveOutContext pwContext = new PwGiveOutContext(exportPath, exportInfo.ToDictionary(
                k => k.Key.PersistentId,
                v => (PwGiveOutContext.PwGiveOutInfo)v.Value)))
            {
                foreach (var entry in exportInfo)
                {
                    if (entry.Value.IsReference)
                        continue;
                    IEnumerable<ProjectWise.CheckOutLocation.Properties> docInfo = null;

                    {
                        logScope.Log($"{nameof(ds)}.Documents.Download {{0}}", entry.Value.Document);
                        ds.Documents.Download(entry.Value.Document,

                        ref docInfo, Documents.FetchFlags.HandleElementSelection | Documents.FetchFlags.HandleDocumentBookmarks, exportPath, pwContext);
                    }

                    foreach (var info in docInfo)
                    {
                        ExportInfo current;

                        // Files that do not belong to the package are ignored. A document that is
                        // already recorded, such as a reference shared by two outputs, is added to
                        // the result only once.
                        if (!exportInfo.TryGetValue(info.Document, out current))
                            continue;

                        if (current.IsFetched)
                            continue;

                        current.IsFetched = true;
                        result.Add(new Result(current.PackageItemId, current.Document.PersistentId, System.IO.Path.Combine(info.LocalDirectory.Replace('/', '\\'), info.LocalFileName)));
                    }
                }
                // The check runs after all downloads, so a reference fetched together with a later
                // output still counts.
                if (exportInfo.Select(entry => entry.Value).Any(gi => !gi.IsFetched))
                {
                    throw new Exception(Properties.Resources.ProjectWiseFileExport_Export_Not_every_file_was_fetched_from_server);
                }

                return result;
            }
        }
    }

    /// <summary>
    /// Serves as the callback object for the datasource download. It maps document Guids to their
    /// planned subfolder and file name, and holds COM instances cached during the operation until
    /// Dispose.
    /// </summary>
    internal class PwGiveOutContext : IReferenceUpdateContext, IFileFetchContext, IOperationScopedCache, IDisposable
    {
        public class PwGiveOutInfo
        {
            public string SubFolder;

            public string FileName;

            public bool IsFetched;
        }

        private readonly Dictionary<Guid, PwGiveOutInfo> m_documentGuidToInfo;

        private readonly Dictionary<Guid, object> m_cachedInstances = new Dictionary<Guid, object>();

        private readonly string m_rootPath;

        public PwGiveOutContext(string rootPath, Dictionary<Guid, PwGiveOutInfo> documentGuidToInfo)
        {
            this.m_rootPath = rootPath;
            this.m_documentGuidToInfo = documentGuidToInfo;
        }

        /// <summary>
        /// Requests an update only for a reference to another document that is part of the export.
        /// Self references and documents outside the export leave needUpdate as it came in.
        /// </summary>
        void IReferenceUpdateContext.OnConfirmNeedToUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref bool needUpdate)
        {
            if (refInfo.refDocGuid == docGuid)
            {
                return;
            }
            if (!m_documentGuidToInfo.ContainsKey(refInfo.refDocGuid))
            {
                return;
            }
            needUpdate = true;
        }

        /// <summary>
        /// Rewrites a reference's path to be relative from the referencing document's subfolder to
        /// the referenced document's subfolder. For a document in "A\B\" referring to a file in
        /// "A\C\", the shared leading segment A is skipped, B becomes "..", and C is appended,
        /// giving "..\C\file". A referencing document at the export root just gets the referenced
        /// subfolder and name.
        /// </summary>
        void IReferenceUpdateContext.OnUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref string path)
        {
            if (refInfo.refDocGuid == docGuid)
            {
                return;
            }
            PwGiveOutInfo linkTo;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out linkTo))
            {
                return;
            }
            PwGiveOutInfo linkFrom;
            if (!m_documentGuidToInfo.TryGetValue(refInfo.refDocGuid, out linkFrom))
            {
                return;
            }
            if (linkTo.SubFolder.Length < 1)
            {
                path = Path.Combine(linkFrom.SubFolder, linkFrom.FileName);
                return;
            }
            // RemoveEmptyEntries drops the empty piece left after the trailing backslash that
            // GetRelativePath appends.
            string[] toks = linkTo.SubFolder.Split(new char[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
            string[] froks = linkFrom.SubFolder.Split(new char[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
            int stopAt;
            for (stopAt = 0; stopAt < toks.Length && stopAt < froks.Length; ++stopAt)
            {
                // Segments are compared ordinally and ignoring case, so "a" and "A" count as the
                // same folder.
                if (string.Compare(toks[stopAt], froks[stopAt], StringComparison.OrdinalIgnoreCase) != 0)
                {
                    break;
                }
            }
            var prefix = "";
            for (int i = stopAt; i < toks.Length; ++i)
            {
                prefix = Path.Combine(prefix, "..");
            }
            for (int i = stopAt; i < froks.Length; ++i)
            {
                prefix = Path.Combine(prefix, froks[i]);
            }
            path = Path.Combine(prefix, linkFrom.FileName);
        }

        /// <summary>
        /// A document already marked fetched is reused instead of downloaded again. Documents
        /// outside the export are always reported as reusable.
        /// </summary>
        void IFileFetchContext.OnCheckForDocumentFileReuse(ref Guid docGuid, int folderId, int documentId, out bool reuseExistingFile)
        {
            PwGiveOutInfo current;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out current))
            {
                reuseExistingFile = true;
                return;
            }
            reuseExistingFile = current.IsFetched;
        }

        /// <summary>
        /// Places each export document under the root joined with its subfolder and keeps the
        /// proposed file name. Other documents keep their proposed location.
        /// </summary>
        void IFileFetchContext.OnConfirmLocationForDocumentFile(ref Guid docGuid, int folderId, int documentId, ref string directory, ref string fileName)
        {
            PwGiveOutInfo current;
            if (!m_documentGuidToInfo.TryGetValue(docGuid, out current))
            {
                return;
            }
            directory = Path.Combine(m_rootPath, current.SubFolder);
        }

        /// <summary>
        /// Caching a new instance under an id that is already in use releases the previous instance
        /// first. The new instance is kept until it is replaced or until Dispose releases it.
        /// </summary>
        void IOperationScopedCache.CacheInstance(ref Guid uniqueId, object instance)
        {
            object existingInstance;
            if (m_cachedInstances.TryGetValue(uniqueId, out existingInstance))
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(existingInstance);
            }
            m_cachedInstances[uniqueId] = instance;
            System.Runtime.InteropServices.Marshal.AddRef(System.Runtime.InteropServices.Marshal.GetIUnknownForObject(instance));
        }

        /// <summary>
        /// Leaves instance null when nothing is cached under the id.
        /// </summary>
        void IOperationScopedCache.GetCachedInstance(ref Guid uniqueId, out object instance)
        {
            m_cachedInstances.TryGetValue(uniqueId, out instance);
        }

        /// <summary>
        /// Releases every cached COM instance and empties the cache. Export guarantees this runs
        /// through its using block.
        /// </summary>
        public void Dispose()
        {
            foreach (var entry in m_cachedInstances.Values)
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(entry);
            }
            m_cachedInstances.Clear();
            GC.SuppressFinalize(this);
        }
    }
}
