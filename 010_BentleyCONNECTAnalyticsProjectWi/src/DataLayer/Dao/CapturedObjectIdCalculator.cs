namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
    using Bentley.CONNECT.Analytics.UploadClient;

    /// <summary>
    /// The CapturedObjectIdCalculator calculated the ID based on all of the 
    /// ID column values captured. This process is relatively slow and 
    /// inefficient: every column value has to be matched to the list of IDs, 
    /// which calls for a lookup on the 'table.IdCol' array.
    /// </summary>
    internal class CapturedObjectIdCalculator
    {
        private readonly HookedTable m_table;
        private readonly System.Guid m_uniqueContext;
        private readonly string m_objectType;
        private readonly object[] m_ids;
        private readonly Dictionary<string, int> m_idIndexes;

        public CapturedObjectIdCalculator(HookedTable table, string objectType, System.Guid uniqueContext, bool forInventory = false)
        {
            this.m_objectType = objectType;
            this.m_uniqueContext = uniqueContext;
            this.m_table = table;

            if (forInventory)
            {
                this.m_ids = new object[table.IdColsForInventory.Length];
                this.m_idIndexes = this.m_table.IdColsForInventory.Select((e, i) => new { C = e.Name, I = i }).ToDictionary(x => x.C, x => x.I, StringComparer.OrdinalIgnoreCase);

            }
            else
            {
                this.m_ids = new object[table.IdCols.Length];
                this.m_idIndexes = this.m_table.IdCols.Select((e, i) => new { C = e, I = i }).ToDictionary(x => x.C, x => x.I, StringComparer.OrdinalIgnoreCase);
            }
        }

        public CapturedObjectIdCalculator(CapturedObjectIdCalculator template)
        {
            this.m_objectType = template.m_objectType;
            this.m_uniqueContext = template.m_uniqueContext;
            this.m_table = template.m_table;
            this.m_ids = (object[])template.m_ids.Clone();
            this.m_idIndexes = template.m_idIndexes;
        }

        public bool TryGetIndex(string cname, out int idIndex)
        {
            return this.m_idIndexes.TryGetValue(cname, out idIndex);
        }

        public void OnColumnValue(string cname, object dbValue)
        {
            int idIndex;
            if (this.TryGetIndex(cname, out idIndex))
            {
                this.OnColumnValue(idIndex, dbValue);
            }
        }

        public void OnColumnValue(int idIndex, object dbValue)
        {
            DateTime? dateValue = dbValue as DateTime?;
            int? intValue = dbValue as int?;
            long? longValue = dbValue as long?;
            decimal? decimalValue = dbValue as decimal?;
            string stringValue = dbValue as string;
            Guid? guidValue = dbValue as Guid?;
            Guid? bytesGuid = dbValue is byte[] ? new Guid((byte[])dbValue) : (Guid?)null;
            Guid parsedGuid;

            this.m_ids[idIndex] = (object)dateValue
                ?? (object)intValue
                ?? (object)longValue
                ?? (object)decimalValue
                ?? (object)guidValue
                ?? (object)bytesGuid
                ?? (Guid.TryParse(stringValue, out parsedGuid) ? (object)parsedGuid : stringValue);
        }

        /// <summary>
        /// Calculates GUID that uniquelly identifies this object.
        /// </summary>
        /// <returns>The calculated guid</returns>
        public System.Guid CalculateGuid()
        {
            System.Guid g;

            if (!this.m_table.IsByForeignGuid && this.m_ids.Length == 1 && this.m_ids[0] is System.Guid)
            {
                // If we have only one ID of a GUID type, we use the GUID as is, without calculatng the MD5 hash.
                g = (System.Guid)this.m_ids[0];
            }
            else
            {
                // Otherwise we calculate a deterministic guid which is a MD5 hash of the composite string containing
                // the namespace GUID, the object type and all the IDs separated with dots.
                g = UniqueIdentifier.FromNamespaceAndIds(this.m_uniqueContext, this.m_objectType, this.m_ids);
            }

            return g;
        }

        public IEnumerable<ObjectIdVal> GetRowIdentifiers()
        {
            if (this.m_ids.Any(id => id == null))
            {
                throw new KeyNotFoundException();
            }

            return this.m_ids.Select(o =>
            {
                return o is Guid
                    ? new ObjectIdVal((Guid)o)
                    : o is DateTime
                        ? new ObjectIdVal((DateTime)o)
                        : new ObjectIdVal(Convert.ToUInt64(o));
            });
        }
    }
}
