/*
 * Marks a field or property as a related instance reached through a named relationship. Parser's
 * GetPrefix turns it into a relation-direction-class key, with the class written as Schema.Class
 * when a schema is given. The includeProperties argument is stored as IncludeAllProperties.
 */
using System;

namespace WSGSharp
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class RelatedClassAttribute : Attribute
    {
        public RelatedClassAttribute(string relationName, string className, Direction direction = Direction.Forward, bool includeProperties = false, string schemaName = null)
        {
            RelationName = relationName;
            SchemaName = schemaName;
            ClassName = className;
            Direction = direction;
            IncludeAllProperties = includeProperties;
        }

        public string RelationName { get; set; }

        public string ClassName { get; set; }

        public string SchemaName { get; set; }

        public Direction Direction { get; set; }

        public bool IncludeAllProperties { get; set; }
    }
}
