/*
 * Reads one property for each document in a list of GUIDs and returns a map from GUID to value.
 * The string, integer and GUID variants share one loop in Read, each passing a reader that takes
 * row 0 of the document's data buffer. Read selects the buffer by GUID, calls the reader only when
 * the buffer has at least one row, and frees the buffer in a finally block.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Reads one property of several documents (by GUID) from the DMS client: the portal's document property requests.
    /// Documents that the data source does not hold are left out of the result.
    /// </summary>
    public static unsafe class ProjectWiseDocumentsProperties
    {
        public static Dictionary<Guid, string> GetDocumentsStringProperty(ICollection<Guid> documentGuids, int propertyId)
        {
            return Read(documentGuids, buffer => ResultRow.ReadString(buffer, (DocumentBufferProperty)propertyId, 0));
        }

        public static Dictionary<Guid, long> GetDocumentsIntegerProperty(ICollection<Guid> documentGuids, int propertyId)
        {
            // The native int is widened to long. propertyId is passed through as a raw id here,
            // while the string and GUID readers cast it to DocumentBufferProperty.
            return Read(documentGuids, buffer => (long)UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, propertyId, 0));
        }

        public static Dictionary<Guid, Guid> GetDocumentsGuidProperty(ICollection<Guid> documentGuids, int propertyId)
        {
            return Read(documentGuids, buffer => ResultRow.ReadGuid(buffer, (DocumentBufferProperty)propertyId, 0));
        }

        /// <summary>
        /// A custom delegate is needed because a pointer type such as void* cannot be a generic
        /// type argument of Func.
        /// </summary>
        private delegate T PropertyReader<T>(void* buffer);

        private static Dictionary<Guid, T> Read<T>(ICollection<Guid> documentGuids, PropertyReader<T> read)
        {
            var result = new Dictionary<Guid, T>();
            foreach (Guid id in documentGuids)
            {
                Guid guid = id;
                void* buffer = NativeMethods.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
                if (null == buffer)
                {
                    continue;
                }
                try
                {
                    if (UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(buffer) > 0)
                    {
                        // A GUID listed twice is read twice, and the later value overwrites the
                        // first.
                        result[id] = read(buffer);
                    }
                }
                finally
                {
                    UnsafeNativeMethods.aaApi_DmsDataBufferFree(buffer);
                }
            }
            return result;
        }
    }
}
