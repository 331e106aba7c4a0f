/*
 * Immutable status snapshot for one object type, holding its type id, completion flag and LastIds.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class ObjectInventoryStatusDaoEntry
    {
        public ObjectInventoryStatusDaoEntry( ulong typeId, bool isComplete, ObjectIdVal[] lastIds )
        {
            // Stores the caller's array reference itself, so later changes to that array show
            // through.
            LastIds = lastIds;
            IsComplete = isComplete;
            TypeId = typeId;
        }

        public ulong TypeId { get; private set; }
        public bool IsComplete { get; private set; }
        public ObjectIdVal[] LastIds { get; private set; }
    }
}
