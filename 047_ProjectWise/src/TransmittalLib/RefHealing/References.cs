/*
 * Exports the package items of an outgoing package whose origin is an external ProjectWise file
 * into a local directory that mirrors the package folder tree. GetGiveOutOperationInfo resolves
 * those items' URLs to ProjectWise documents. Export downloads each non-reference document through
 * a PwGiveOutContext. During downloads the context places each file in its package subfolder,
 * rewrites references between package documents to relative paths, and holds COM instances for the
 * operation. Export and the context share the same info objects, so the isFetched flag set by
 * Export controls whether the context lets a file be reused. Export throws if any entry,
 * references included, ends up unfetched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Bentley.Connect.Client.API.V1;
using Microsoft.WindowsAzure.Storage;
using ProjectWise;
using BTSTypes;
using BTS.Err;
using System.Windows.Threading;
using BTS.Notify;
using BRIRIBEX.Model.Enum;
using ProjectWiseDoc = ProjectWise.Document;
using ProjectWise.Deliverables.Management.Client.Managed;
using BRIRIBEX.Audit.Context.WrksHistCtx;
using TransmittalLib.RefHealing;
using BRIRIBEX.Model.Audit.WrksHistCtx;
using System.IO;
using ProjectWise.Deliverables.Management.Client.Managed.API.Props;
using ProjectWise.Managed.API;
using ProjectWise.Managed.API.Extensions.Refs;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;

namespace TransmittalLib.RefHealing
{
    internal static class ProjectWiseFileExport
    {
        /// <summary>
        /// Derives from PwGiveOutInfo so the same object serves as Export's record and as the
        /// context's lookup value.
        /// </summary>
        private class ExportInfo : PwGiveOutContext.PwGiveOutInfo
        {
            public string url;
            public DocumentId document;
            public Guid packageItemId;
            public bool isReference;
        }

        /// <summary>
        /// Links a package item to its ProjectWise document GUID and the local path it was written
        /// to.
        /// </summary>
        public class Result
        {
            public Result(Guid id, Guid pw, string path)
            {
                this.packageItemId = id;
                this.pwGuid = pw;
                this.path = path;
            }

            public Guid packageItemId { get; private set; }
            public string path { get; private set; }
            public Guid pwGuid { get; private set; }
        }

        /// <summary>
        /// Walks up to the top folder, pushing names so that they pop root-first. The root folder's
        /// own name is left out, and each part ends with a backslash. For example, Root &gt; A &gt;
        /// B gives "A\B\", and a top-level folder of type Root gives "".
        /// </summary>
        private static string GetRelativePath(OutgoingPackageFolder folder)
        {
            var parts = new Stack<string>();
            while (folder.ParentFolder != null)
            {
                parts.Push(folder.Name);
                folder = folder.ParentFolder;
            }
            if (folder.Type != PackageFolderType.Root)
                parts.Push(folder.Name);

            // The initial capacity covers every name plus one separator per name.
            var builder = new System.Text.StringBuilder(parts.Sum(name => name.Length) + parts.Count);
            foreach (var path in parts)
            {
                builder.Append(path);
                builder.Append('\\');
            }

            return builder.ToString();
        }

        /// <summary>
        /// Only items whose origin is an external ProjectWise file are included. Files and
        /// references differ only in isReference, and any other item type throws.
        /// </summary>
        private static Dictionary<DocumentId, ExportInfo> GetGiveOutOperationInfo(OutgoingPackage package)
        {
            var infos = new List<ExportInfo>();
            foreach (var folder in package.Folders)
            {
                foreach (var item in folder.Items)
                {
                    if (item.OriginFile != null && item.OriginFile.SourceType == FileSourceType.ProjectWiseExternal)
                    {
                        switch (item.Type)
                        {
                            case PackageItemType.File:
                                infos.Add(new ExportInfo { url = item.OriginFile.Url, isReference = false, subFolder = GetRelativePath(folder), fileName = item.OriginFile.Name, packageItemId = item.Id });
                                break;
                            case PackageItemType.Reference:
                                infos.Add(new ExportInfo { url = item.OriginFile.Url, isReference = true, subFolder = GetRelativePath(folder), fileName = item.OriginFile.Name, packageItemId = item.Id });
                                break;
                            default:
                                throw new Exception(Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_Unknown_package_item_type);
                        }
                    }
                }
            }

            // All URLs are resolved in one call. Pairing by index assumes the results come back in
            // input order, and a count mismatch throws. ToDictionary throws if two items resolve
            // to the same document.
            var documents = Moniker.CreateFrom(infos.Select(x => x.url).ToArray()).Select(x => x.Document).ToArray();
            if (documents.Length != infos.Count)
                throw new Exception(Resources.ProjectWiseFileExport_GetGiveOutOperationInfo_One_or_more_documents_are_unavailable_for_packing);

            int i = 0;
            foreach (var info in infos)
                info.document = documents[i++];
            return infos.ToDictionary(k => k.document, v => v);
        }

        /// <summary>
        /// The target directory must already exist. Only non-reference entries start a download.
        /// Reference entries count as fetched only when they appear in a host's downloaded set.
        /// </summary>
        public static List<Result> Export(Datasource ds, string exportPath, OutgoingPackage package)
        {
            if (!Directory.Exists(exportPath))
                throw new Exception(Resources.ProjectWiseFileExport_Export_Give_out_directory_must_exist);

            var info = GetGiveOutOperationInfo(package);

            var giveOutResult = new List<Result>();

            // The context is keyed by persistent GUID but receives the same info objects, so
            // isFetched changes made below are visible to its callbacks.
            using (var context = new PwGiveOutContext(exportPath, info.ToDictionary(k => k.Key.PersistentId, v => (PwGiveOutContext.PwGiveOutInfo)v.Value)))
            {
                foreach (var entry in info)
                {
                    if (!entry.Value.isReference)
                    {
                        CheckOutLocation.Properties[] outDocs;
                        ds.Documents.Download(entry.Value.document, out outDocs,
                    Documents.FetchFlags.FetchFile | Documents.FetchFlags.IgnoreEFCheckOut | Documents.FetchFlags.ConfirmDocumentFileLocation, exportPath, context);

                        foreach (var giveOut in outDocs)
                        {
                            ExportInfo giveOutInfo;
                            // A download can return documents outside the package, which are
                            // ignored, or documents already recorded by an earlier host, which are
                            // skipped, so each package item gets at most one Result.
                            if (info.TryGetValue(giveOut.Document, out giveOutInfo) && !giveOutInfo.isFetched)
                            {
                                giveOutInfo.isFetched = true;
                                // Forward slashes in the local directory are turned into
                                // backslashes before the file name is joined.
                                giveOutResult.Add(new Result(giveOutInfo.packageItemId, giveOutInfo.document.PersistentId, Path.Combine(giveOut.LocalDirectory.Replace('/', '\\'), giveOut.LocalFileName)));
                            }
                        }
                    }
                }
            }
            // Runs after the context has been disposed. One unfetched entry, for example a
            // reference no host pulled in, fails the whole export.
            if (info.Select(entry => entry.Value).Any(gi => !gi.isFetched))
            {
                throw new Exception(Resources.ProjectWiseFileExport_Export_Not_every_file_was_fetched_from_server);
            }
            return giveOutResult;
        }
    }

    /// <summary>
    /// Receives callbacks from the ProjectWise download so it can place files, adjust reference
    /// paths and hold COM instances for one give-out.
    /// </summary>
    internal class PwGiveOutContext : IReferenceUpdateContext, IFileFetchContext, IOperationScopedCache, IDisposable
    {
        public class PwGiveOutInfo
        {
            public string subFolder;
            public string fileName;
            public bool isFetched;
        }

        private readonly Dictionary<Guid, PwGiveOutInfo> documentGuidToInfo;
        private readonly string rootPath;

        public PwGiveOutContext(string rootPath, Dictionary<Guid, PwGiveOutInfo> documentGuidToInfo)
        {
            this.rootPath = rootPath;
            this.documentGuidToInfo = documentGuidToInfo;
        }

        #region IReferenceUpdateContext implementation

        /// <summary>
        /// needUpdate is set only when the reference points to a different package document.
        /// Self-references and references to documents outside the package keep the incoming value.
        /// </summary>
        void IReferenceUpdateContext.OnConfirmNeedToUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref bool needUpdate)
        {
            if (refInfo.refDocGuid == docGuid)
                return;            

            if (!documentGuidToInfo.ContainsKey(refInfo.refDocGuid))
                return;

            needUpdate = true;
        }
        /// <summary>
        /// A host at the package root gets the reference's subfolder plus file name. Otherwise,
        /// after the common leading folders (compared case-insensitively), it gets one ".." per
        /// remaining host folder, then the reference's remaining folders. For example, host "A\B\"
        /// and reference "A\C\" with file x.dgn give "..\C\x.dgn".
        /// </summary>
        void IReferenceUpdateContext.OnUpdateFileLocationForReference(ref Guid docGuid, ref NetReferenceInfo refInfo, ref string path)
        {
            if (refInfo.refDocGuid == docGuid)
                return;

            PwGiveOutInfo hostInfo;
            if (!documentGuidToInfo.TryGetValue(docGuid, out hostInfo))
                return;

            PwGiveOutInfo refInfosInfo;
            if (!documentGuidToInfo.TryGetValue(refInfo.refDocGuid, out refInfosInfo))
                return;

            // An empty subFolder means the host sits directly in the package root.
            if (hostInfo.subFolder.Length < 1)
            {
                path = Path.Combine(refInfosInfo.subFolder, refInfosInfo.fileName);
            }
            else
            {
                var lhsSplit = hostInfo.subFolder.Split(new char[]{ Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
                var rhsSplit = refInfosInfo.subFolder.Split(new char[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);

                int l = 0, r = 0;
                for (; l < lhsSplit.Length && r < rhsSplit.Length; l++, r++)
                {
                    if (string.Compare(lhsSplit[l], rhsSplit[r], StringComparison.OrdinalIgnoreCase) != 0)
                        break;
                }

                string relativePart = "";

                for (; l < lhsSplit.Length; l++)
                {
                    relativePart = Path.Combine(relativePart, "..");
                }

                for (; r < rhsSplit.Length; r++)
                {
                    relativePart = Path.Combine(relativePart, rhsSplit[r]);
                }
                path = Path.Combine(relativePart, refInfosInfo.fileName);
            }
        }

        #endregion

        #region IFileFetchContext implementation

        /// <summary>
        /// Documents outside the package always reuse an existing file. Package documents are
        /// downloaded the first time and reused once Export has marked them fetched.
        /// </summary>
        void IFileFetchContext.OnCheckForDocumentFileReuse(ref Guid docGuid, Int32 folderId, Int32 documentId, out Boolean reuseExistingFile)
        {
            PwGiveOutInfo info;
            if (!documentGuidToInfo.TryGetValue(docGuid, out info))
            {
                reuseExistingFile = true;
                return;
            }
            reuseExistingFile = info.isFetched;
        }

        /// <summary>
        /// Only the directory is redirected, to rootPath plus the package subfolder; the proposed
        /// file name is kept. Documents outside the package keep the proposed location.
        /// </summary>
        void IFileFetchContext.OnConfirmLocationForDocumentFile(ref Guid docGuid, Int32 folderId, Int32 documentId, ref String directory, ref String fileName)
        {
            PwGiveOutInfo info;
            if (!documentGuidToInfo.TryGetValue(docGuid, out info))
                return;

            directory = Path.Combine(rootPath, info.subFolder);
        }

        #endregion

        #region IOperationScopedCache implementation

        /// <summary>
        /// COM objects cached by GUID for the duration of one give-out; they are released in
        /// Dispose.
        /// </summary>
        private readonly Dictionary<Guid, Object> cachedInstances = new Dictionary<Guid, object>();
        
        /// <summary>
        /// When a GUID is cached again, the COM object it held is released before the new one is
        /// stored.
        /// </summary>
        void IOperationScopedCache.CacheInstance(ref Guid uniqueId, object instance)
        {
            object previousInstance;
            if (cachedInstances.TryGetValue(uniqueId, out previousInstance))
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(previousInstance);
            }

            cachedInstances[uniqueId] = instance;
        }

        /// <summary>
        /// A GUID that has not been cached yields null.
        /// </summary>
        void IOperationScopedCache.GetCachedInstance(ref Guid uniqueId, out object instance)
        {
            if (!cachedInstances.TryGetValue(uniqueId, out instance))
            {
                instance = null;
            }
        }

        #endregion

        #region IDisposable implementation

        /// <summary>
        /// Releases every cached COM object and empties the cache. Export's using block makes this
        /// run even when a download throws.
        /// </summary>
        public void Dispose()
        {
            foreach (var instance in cachedInstances.Values)
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(instance);
            }
            cachedInstances.Clear();
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
