/*
 * Common base for ObjNode and JsonNode: a name plus flags and optional relation details shared by
 * both trees.
 */
namespace WSGSharp
{
    internal abstract class Node
    {
        protected Node(string name = null)
        {
            Name = name;
        }

        public bool ContainsAllProperties { get; set; }

        public bool IsArray { get; set; }

        public bool IsRelation { get; set; }

        public string Name { get; protected set; }

        public RelationInfo RelationInfo { get; set; }
    }
}
