/*
 * Mirror node of an ObjNode that carries the JSON name used in filters and keeps its own child and
 * parent links; ObjNode creates it and adds children to it as its own tree grows.
 */
using System.Collections.Generic;
using System.Linq;

namespace WSGSharp
{
    internal class JsonNode : Node
    {
        private readonly Dictionary<string, JsonNode> m_childs = new Dictionary<string, JsonNode>();

        public IEnumerable<JsonNode> Childs => m_childs.Values;

        public JsonNode Parent { get; private set; }

        public ObjNode ObjNode { get; private set; }

        internal JsonNode(ObjNode objNode, string name) : base(name)
        {
            ObjNode = objNode;
        }

        public JsonNode this[string name]
        {
            get
            {
                m_childs.TryGetValue(name, out JsonNode node);
                return node;
            }
        }

        public void ClearChilds()
        {
            m_childs.Clear();
        }

        public JsonNode AddChild(JsonNode child)
        {
            // Children are keyed by name, so adding a second child with the same name throws.
            m_childs.Add(child.Name, child);

            child.Parent = this;
            return child;
        }

        public override string ToString()
        {
            string value = Name;
            // E.g. name a with ObjNode A, with children and IsArray set, prints [{a(A)}].
            value = ObjNode != null && ObjNode.Name != Name ? value + "(" + ObjNode.Name + ")" : value;
            value = Childs.Any() ? "{" + value + "}" : value;
            value = IsArray ? "[" + value + "]" : value;

            return value;
        }
    }
}
