/*
 * Tree node for object members that owns a paired JsonNode holding the JSON name; AddChild and
 * ClearChilds change both trees together, so each JsonNode tree mirrors its ObjNode tree.
 */
using System.Collections.Generic;
using System.Linq;

namespace WSGSharp
{
    internal class ObjNode : Node
    {
        private readonly Dictionary<string, ObjNode> m_childs = new Dictionary<string, ObjNode>();

        public IEnumerable<ObjNode> Childs => m_childs.Values;

        public ObjNode Parent { get; private set; }

        public JsonNode JsonNode { get; private set; }

        public ObjNode(string name, string wsgJsonName) : base(name)
        {
            JsonNode = new JsonNode(this, wsgJsonName);
        }

        public ObjNode this[string name]
        {
            get
            {
                m_childs.TryGetValue(name, out ObjNode node);
                return node;
            }
        }

        public void ClearChilds()
        {
            m_childs.Clear();
            JsonNode.ClearChilds();
        }

        public ObjNode AddChild(ObjNode child)
        {
            // Dictionary.Add throws on a duplicate name; the JsonNode side is keyed by JSON name
            // instead.
            m_childs.Add(child.Name, child);

            child.Parent = this;
            JsonNode.AddChild(child.JsonNode);
            return child;
        }

        /// <summary>
        /// Merges another tree's children into this one by name: a matching child is merged
        /// recursively, and any other child is attached and reparented here, while the source node
        /// still lists it.
        /// </summary>
        public void MergeChilds(ObjNode node)
        {
            foreach (var child in node.Childs)
            {
                if (m_childs.TryGetValue(child.Name, out ObjNode existing))
                    existing.MergeChilds(child);
                else
                    AddChild(child);
            }
        }

        public override string ToString()
        {
            string value = Name;
            value = (JsonNode != null && JsonNode.Name != Name) ? value + "(" + JsonNode.Name + ")" : value;
            value = Childs.Any() ? "{" + value + "}" : value;
            value = IsArray ? "[" + value + "]" : value;

            return value;
        }
    }
}
