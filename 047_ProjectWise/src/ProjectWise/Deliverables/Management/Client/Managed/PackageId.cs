/*
 * Identifies a package by a key string plus a Guid, built through Create and printed as key and
 * Guid joined by a colon.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public class PackageId
    {
        public string BentleyConnectKey;
        public Guid Id;

        public static PackageId Create(string bcKey, Guid id)
        {
            return new PackageId { BentleyConnectKey = bcKey, Id = id };
        }

        public override string ToString()
        {
            // A null key formats as an empty string, so the result then begins with the colon.
            return string.Format("{0}:{1}", BentleyConnectKey, Id);
        }
    }
}
