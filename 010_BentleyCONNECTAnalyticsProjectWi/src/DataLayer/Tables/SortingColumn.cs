/*
 * Immutable ordering column: name, id type and direction, set once by the constructor, as used for
 * the inventory ordering of a table.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    public class SortingColumn
    {
        public SortingColumn(string name, IdType idType, OrderingDirection order)
        {
            Name = name;
            Order = order;
            IdType = idType;
        }

        public string Name { get; private set; }

        public OrderingDirection Order { get; private set; }

        public IdType IdType { get; private set; }
    }
}
