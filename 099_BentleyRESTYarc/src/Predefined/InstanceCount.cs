/*
 * Entity carrying a Count plus EC schema and class names. TypeRegistry registers it under the
 * schema given below and, since it lacks a WsgClassName attribute, uses the CLR name.
 */
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.REST.Yarc.Predefined
{
    [WsgSchema("Bentley_Standard_Classes")]
    public class InstanceCount : IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }

        public string SchemaName { get; set; }

        public string ClassName { get; set; }

        public string ECSchemaName { get; set; }

        public string ECClassName { get; set; }

        public int Count { get; set; }
    }
}
