/*
 * Plain data holder naming a relation, its schema and class, and its direction.
 */
namespace WSGSharp
{
    internal class RelationInfo
    {
        public string SchemaName { get; set; }

        public string ClassName { get; set; }

        public Direction Direction { get; set; }

        public string RelationName { get; set; }
    }
}
