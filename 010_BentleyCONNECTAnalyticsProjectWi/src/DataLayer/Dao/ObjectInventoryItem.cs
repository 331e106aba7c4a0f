/*
 * Keeps a copied list of id values, so later changes to the source sequence are not seen.
 */
using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class ObjectInventoryItem
    {
        public ObjectInventoryItem( IEnumerable<ObjectIdVal> idValues )
        {
            IdValues = new List<ObjectIdVal>(idValues);
        }

        public IEnumerable<ObjectIdVal> IdValues { get; private set; }
    }
}
