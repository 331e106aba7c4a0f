/*
 * Treats two property values as equal when their repository id and object id match, ignoring any
 * other members, so hashed collections and set operations count such values as one.
 */
using System.Collections.Generic;
using BRIRIBEX.Model;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class EbObjectPropertyValueComparer : IEqualityComparer<EbObjectPropertyValue>
    {
        public bool Equals(EbObjectPropertyValue x, EbObjectPropertyValue y)
        {
            // Two nulls are equal, while a null and a non-null never are.
            if (x == null)
            {
                return y == null;
            }

            if (y == null)
            {
                return false;
            }

            return x.RepositoryId == y.RepositoryId && x.ObjectId == y.ObjectId;
        }

        public int GetHashCode(EbObjectPropertyValue obj)
        {
            // Hashes only the same two ids that Equals compares, so values that are equal always
            // get the same hash.
            return obj.RepositoryId.GetHashCode() * 27 + obj.ObjectId.GetHashCode();
        }
    }
}
