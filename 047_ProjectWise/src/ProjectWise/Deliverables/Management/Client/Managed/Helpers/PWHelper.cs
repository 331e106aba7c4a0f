/*
 * Converts between document GUIDs and file-binding records, and derives a sequence number and a
 * file type from file records. An external id is built by joining the numeric value of
 * FileSourceType.ProjectWiseExternal and a GUID with an underscore, and GetPWDocId parses that
 * format back. When no external id is given, the GUID is read instead from the first binding of
 * that source type. Overloads cover several binding and file record types; the outgoing-package
 * bindings are mapped to FileBinding and passed to the common parser.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal static class PWHelper
    {
        public static String GetExternalDocId(Guid docId)
        {
            // An empty GUID yields null rather than an id with an all-zero suffix.
            if (docId == Guid.Empty)
            {
                return null;
            }

            // The "D" format on an enum writes its underlying integer, not its name, and the GUID
            // is written in its default hyphenated form.
            return String.Format("{0:D}_{1}", FileSourceType.ProjectWiseExternal, docId);
        }

        internal static Guid GetPWBindingId(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
            {
                return Guid.Empty;
            }

            // Only the first matching binding counts; any later bindings of the same type are
            // ignored.
            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                return pwBinding.Id;
            }

            return Guid.Empty;
        }
        /// <summary>
        /// This repeats the FileBinding overload for incoming-package binding records, so the two
        /// must be kept in step.
        /// </summary>
        internal static Guid GetPWBindingId(IEnumerable<BTSTypes.Operation.GetIncomingPackage.FileBindingInfo> bindings)
        {
            if (bindings == null)
            {
                return Guid.Empty;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                return pwBinding.Id;
            }

            return Guid.Empty;
        }
        public static Guid GetPWDocId(String externalId, IEnumerable<FileBinding> bindings = null)
        {
            // Bindings are consulted only when the external id is missing. A non-empty id that
            // fails to parse returns Guid.Empty and does not fall back to the bindings.
            if (String.IsNullOrEmpty(externalId))
            {
                return GetPWDocId(bindings);
            }

            // The prefix is built exactly as in GetExternalDocId, so a value produced there parses
            // back to the same GUID here.
            String start = String.Format("{0:D}_", FileSourceType.ProjectWiseExternal);
            if (externalId.StartsWith(start, StringComparison.OrdinalIgnoreCase))
            {
                if (Guid.TryParse(externalId.Substring(start.Length), out var id))
                {
                    return id;
                }
            }

            return Guid.Empty;
        }
        public static Guid GetPWDocId(String externalId, IEnumerable<BTSTypes.Operation.GetOutgoingPackage.FileBindingInfo> bindings)
        {
            IEnumerable<FileBinding> convertedBindings = null;
            if (bindings != null)
            {
                // Select is lazy, so each record is converted only when enumerated. FirstOrDefault
                // stops at the first match, and nothing is converted when externalId is non-empty.
                convertedBindings = bindings.Select(b => new FileBinding()
                {
                    BindingType = b.BindingType,
                    BindingUrl = b.BindingUrl,
                    Id = b.Id,
                    Revision = b.Revision
                });
            }

            return GetPWDocId(externalId, convertedBindings);
        }

        public static Guid GetPWDocId(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
            {
                return Guid.Empty;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                // The GUID comes from BindingUrl, not Id. A URL that is not GUID text gives
                // Guid.Empty, the same result as having no binding.
                if (Guid.TryParse(pwBinding.BindingUrl, out var id))
                {
                    return id;
                }
            }

            return Guid.Empty;
        }
        public static Guid GetPWDocId(IEnumerable<BTSTypes.Operation.GetIncomingPackage.FileBindingInfo> bindings)
        {
            if (bindings == null)
            {
                return Guid.Empty;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                if (Guid.TryParse(pwBinding.BindingUrl, out var id))
                {
                    return id;
                }
            }

            return Guid.Empty;
        }

        /// <summary>
        /// -1 marks "no sequence" for a null list, for no matching binding, or for an unusable
        /// revision.
        /// </summary>
        internal static Int32 GetPWDocSequence(IEnumerable<FileBinding> bindings)
        {
            if (bindings == null)
            {
                return -1;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                return GetPWDocSequence(pwBinding.Revision);
            }

            return -1;
        }
        internal static Int32 GetPWDocSequence(IEnumerable<BTSTypes.Operation.GetIncomingPackage.FileBindingInfo> bindings)
        {
            if (bindings == null)
            {
                return -1;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                return GetPWDocSequence(pwBinding.Revision);
            }

            return -1;
        }
        internal static Int32 GetPWDocSequence(IEnumerable<BTSTypes.Operation.GetOutgoingPackage.FileBindingInfo> bindings)
        {
            if (bindings == null)
            {
                return -1;
            }

            var pwBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
            if (pwBinding != null)
            {
                return GetPWDocSequence(pwBinding.Revision);
            }

            return -1;
        }
        public static Int32 GetPWDocSequence(Int32? revision)
        {
            // Null and negative revisions both map to -1, so -5 gives -1, while 0 gives 0 and 7
            // gives 7.
            if (!revision.HasValue || revision < 0)
            {
                return -1;
            }

            return revision.Value;
        }

        public static String GetFileType(BTSTypes.File file)
        {
            // A set Type takes priority over the file name, and its enum name is returned.
            if (file.Type.HasValue)
            {
                return file.Type.Value.ToString();
            }

            // For "plan.dwg" the extension is ".dwg", which trims to "dwg". A name with no
            // extension gives "", and only a null name gives null.
            String fileType = Path.GetExtension(file.Name);
            if (fileType != null)
            {
                return fileType.Trim('.');
            }

            return "";
        }
        /// <summary>
        /// This applies the same rules to incoming-package file records.
        /// </summary>
        public static String GetFileType(BTSTypes.Operation.GetIncomingPackage.FileInfo file)
        {
            if (file.Type.HasValue)
            {
                return file.Type.Value.ToString();
            }

            String fileType = Path.GetExtension(file.Name);
            if (fileType != null)
            {
                return fileType.Trim('.');
            }

            return "";
        }
    }
}
