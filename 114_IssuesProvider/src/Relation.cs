/*
 * Relationship entries: Relation points to its related instance by moniker only, while
 * RelatedInstance carries the full Instance with its properties.
 */
namespace IssuesProvider
{
    public class Relation
    {
        public string schemaName { get; set; }
        public string className { get; set; }
        public string direction { get; set; }
        public InstanceMoniker relatedInstance { get; set; }
    }

    public class RelatedInstance
    {
        public string schemaName { get; set; }
        public string className { get; set; }
        public string direction { get; set; }
        public Instance relatedInstance { get; set; }
    }
}
