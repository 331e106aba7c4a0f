/*
 * Caches object type ids by name for one ObjectTypeCache instance. A name not yet seen is resolved
 * through EnsureObjectTypeRecord on the given connection and then kept, so later lookups make no
 * database call.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1 {
    using System;
    using System.Collections.Generic;
    using DataLayer;
    using DataLayer.Connection;
    using DataLayer.Dao;
    using DataLayer.Dto;
    using DataLayer.Tables;
    using UploadClient;

    public class ObjectTypeCache {
        /// <summary>
        /// Names are compared ordinally ignoring case, so "Doc" and "DOC" share one entry and one
        /// stored id.
        /// </summary>
        private readonly Dictionary<string, ulong> m_cachedTypeIds = new Dictionary<string, ulong>(StringComparer.OrdinalIgnoreCase);

        internal ObjectTypeCache(IPrivateDataLayer privateDataLayer)
        {
            ObjectTypesDao = privateDataLayer.ObjectTypesDao;
        }

        private IObjectTypesDao ObjectTypesDao { get; set; }

        public ulong GetObjectTypeId(IScopedConnection connection, string typeName)
        {
            ulong res;
            // Entries are never evicted. A miss always writes through EnsureObjectTypeRecord
            // before the id is cached and returned.
            if (!m_cachedTypeIds.TryGetValue(typeName, out res)) {
                res = ObjectTypesDao.EnsureObjectTypeRecord(connection, typeName);
                m_cachedTypeIds.Add(typeName, res);
            }
            return res;
        }
    }
}
