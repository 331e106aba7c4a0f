/*
 * Tags a class with one schema-name string exposed as SchemaName; it is allowed once per class and
 * inherited.
 */
using System;

namespace Bentley.REST.Yarc.Attributes.Wsg
{
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class WsgSchemaAttribute : Attribute
	{
		public string SchemaName { get; }

		public WsgSchemaAttribute(string schemaName)
		{
			SchemaName = schemaName;
		}
	}
}
