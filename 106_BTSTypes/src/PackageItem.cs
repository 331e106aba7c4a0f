/*
 * Data shape for a package item with a name, a type, a deletion flag and revision data given by
 * RevisionSetId and RevisionNumber.
 */
using BRIRIBEX.Model.Enum;
using System;

namespace BTSTypes
{
    public class PackageItem : BtsEntity
    {
        public string Name { get; set; }

        public PackageItemType Type { get; set; }

        public Guid RevisionSetId { get; set; }

        public int RevisionNumber { get; set; }

        public bool IsDeleted { get; set; }
    }
}
