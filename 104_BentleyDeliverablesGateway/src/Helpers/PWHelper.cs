/*
 * Converts between a ProjectWise document Guid and the identifiers that BTS records carry for it.
 * Those identifiers are an external id string made of the ProjectWiseExternal enum's numeric
 * value, an underscore and the Guid, and file bindings whose BindingType is ProjectWiseExternal.
 * Every binding lookup takes the first binding of that type. When the bindings are null, no such
 * binding exists or its value doesn't parse, the lookups return Guid.Empty or -1, so callers test
 * for those values instead of catching exceptions. File type comes from the file's typed value
 * when set, otherwise from the extension of its name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;

using Bentley.Deliverables.Common;

using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;

namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class PWHelper
    {
        /// <summary>
        /// Formats the enum with ":D" (its numeric value) and the Guid in its default hyphenated
        /// form, the same shape GetPWDocId(string, ...) parses back; an empty Guid yields null
        /// instead of a string.
        /// </summary>
        public static string GetExternalDocId(Guid docId)
        {
            if (docId != Guid.Empty)
            {
                return $"{FileSourceType.ProjectWiseExternal:D}_{docId}";
            }
            return null;
        }

        /// <summary>
        /// Returns the binding record's own Id, not the document Guid stored in its BindingUrl; the
        /// FileBindingInfo overload below applies the same lookup.
        /// </summary>
        internal static Guid GetPWBindingId(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
                return Guid.Empty;

            FileBinding item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);

            return item?.Id ?? Guid.Empty;
        }

        internal static Guid GetPWBindingId(IEnumerable<FileBindingInfo> bindings)
        {
            if (bindings == null)
                return Guid.Empty;

            var item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);

            return item?.Id ?? Guid.Empty;
        }

        public static Guid GetPWDocId(string externalId, IEnumerable<FileBinding> bindings = null)
        {
            // A null or empty external id falls back to the bindings, but a non-empty id that
            // fails to parse does not and yields Guid.Empty.
            if (string.IsNullOrEmpty(externalId))
            {
                return GetPWDocId(bindings);
            }

            var expectedPrefix = $"{FileSourceType.ProjectWiseExternal:D}_";

            // The prefix match ignores case and everything after it must be a complete Guid: the
            // prefix followed by a Guid string returns that Guid, while trailing extra text makes
            // TryParse fail.
            if (externalId.StartsWith(expectedPrefix, StringComparison.OrdinalIgnoreCase)
                && Guid.TryParse(externalId.Substring(expectedPrefix.Length), out Guid value))
            {
                return value;
            }

            return Guid.Empty;
        }

        public static Guid GetPWDocId(string externalId, IEnumerable<BTSTypes.Operation.GetDraft.FileBindingInfo> bindings)
        {
            IEnumerable<FileBinding> fileBindings = null;
            if (bindings != null)
            {
                // Lazily projects the draft bindings into FileBinding copies so the FileBinding
                // overload can search them; the projection is enumerated only if the external id
                // is empty.
                fileBindings = bindings.Select(b => new FileBinding() { BindingType = b.BindingType, BindingUrl = b.BindingUrl, Id = b.Id, Revision = b.Revision });
            }
            return GetPWDocId(externalId, fileBindings);
        }

        public static Guid GetPWDocId(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
                return Guid.Empty;

            FileBinding item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            // The document Guid lives in BindingUrl, so a ProjectWise binding whose URL isn't a
            // Guid gives Guid.Empty, the same as having no binding.
            if (item != null && Guid.TryParse(item.BindingUrl, out Guid value))
            {
                return value;
            }
            return Guid.Empty;
        }

        public static Guid GetPWDocId(IEnumerable<FileBindingInfo> bindings)
        {
            if (bindings == null)
                return Guid.Empty;

            var item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (item != null && Guid.TryParse(item.BindingUrl, out Guid value))
            {
                return value;
            }
            return Guid.Empty;
        }

        /// <summary>
        /// -1 means no ProjectWise sequence; a missing binding passes null to the int? overload,
        /// which also returns -1.
        /// </summary>
        internal static int GetPWDocSequence(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
                return -1;

            FileBinding item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            return GetPWDocSequence(item?.Revision);
        }

        internal static int GetPWDocSequence(IEnumerable<FileBindingInfo> bindings)
        {
            if (bindings == null)
                return -1;

            var item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            return GetPWDocSequence(item?.Revision);
        }

        internal static int GetPWDocSequence(IEnumerable<BTSTypes.Operation.GetDraft.FileBindingInfo> bindings)
        {
            if (bindings == null)
                return -1;

            var item = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            return GetPWDocSequence(item?.Revision);
        }

        public static int GetPWDocSequence(int? revision)
        {
            // Negative revisions collapse to the same -1, so callers check one value: null or -5
            // give -1, while 0 gives 0.
            if (revision == null || revision < 0)
                return -1;

            return revision.Value;
        }

        /// <summary>
        /// Gets file type
        /// </summary>
        /// <param name="file">BTS file object</param>
        public static string GetFileType(BTSTypes.File file)
        {
            // A set Type takes precedence over the file name and is returned as the string form of
            // its value.
            if (file.Type != null)
            {
                return file.Type.Value.ToString();
            }
            else
            {
                // Path.GetExtension returns "" for a name without an extension and null for a null
                // name, and both end as "": "plan.dgn" gives "dgn".
                return Path.GetExtension(file.Name)?.Trim('.') ?? "";
            }
        }

        /// <summary>
        /// Gets file type
        /// </summary>
        /// <param name="file">BTS file object</param>
        public static string GetFileType(BTSTypes.Operation.GetIncomingPackage.FileInfo file)
        {
            if (file.Type != null)
            {
                return file.Type.Value.ToString();
            }
            else
            {
                // Same extension fallback as the BTSTypes.File overload.
                return Path.GetExtension(file.Name)?.Trim('.') ?? "";
            }
        }
    }
}
