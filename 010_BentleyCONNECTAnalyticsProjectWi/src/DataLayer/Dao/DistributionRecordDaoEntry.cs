/*
 * Immutable carrier for one distribution record entry. The constructor sets the record id, object
 * Guid, revision and ordinal numbers, type name id and a data string. Every property has a private
 * setter, so the values never change after construction.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    internal class DistributionRecordDaoEntry
    {
        public DistributionRecordDaoEntry(ulong distRecordId, Guid objectGuid, ulong objectRevisionNumber, ulong ordinalNumber, ulong typeNameId, string data)
        {
            Data = data;
            ObjectRevisionNumber = objectRevisionNumber;
            TypeNameId = typeNameId;
            ObjectGuid = objectGuid;
            DistRecordId = distRecordId;
            OrdinalNumber = ordinalNumber;
        }

        public ulong DistRecordId { get; private set; }

        public Guid ObjectGuid { get; private set; }

        public string Data { get; private set; }

        public ulong TypeNameId { get; private set; }

        public ulong OrdinalNumber { get; private set; }

        public ulong ObjectRevisionNumber { get; private set; }
    }
}
