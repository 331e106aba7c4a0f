/*
 * Lets hashed collections treat two EbObjectPropertyValue instances as equal when both their
 * repository GUID and object id match, rather than comparing references.
 */
using BRIRIBEX.Model;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public class EbObjectPropertyValueComparer : IEqualityComparer<EbObjectPropertyValue>
    {
        public bool Equals(EbObjectPropertyValue x, EbObjectPropertyValue y)
        {
            // Two nulls count as equal, and a null never equals a non-null value.
            if (x == null)
                return null == y;

            if (y == null)
                return false;

            return (x.RepositoryId == y.RepositoryId) && (x.ObjectId == y.ObjectId);
        }

        public int GetHashCode(EbObjectPropertyValue obj)
        {
            // The product may overflow, but in the default unchecked context it wraps rather than
            // throwing.
            return obj.RepositoryId.GetHashCode() * 27 + obj.ObjectId.GetHashCode();
        }
    }
}
