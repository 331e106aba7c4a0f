/*
 * Tags a property with a relationship class name and a Forward or Backward direction. The type
 * registry can return this attribute, and UpdateRelationshipBuilder writes the direction as
 * lowercase "forward" or "backward".
 */
using System;

namespace Bentley.REST.Yarc.Attributes.Wsg
{
	[AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
	public class WsgRelationshipAttribute : Attribute
	{
		public string RelationshipClass { get; }
		public Direction RelationshipDirection { get; }

		public WsgRelationshipAttribute(string relationshipClassName, Direction direction)
		{
			RelationshipClass = relationshipClassName;
			RelationshipDirection = direction;
		}

		public enum Direction { Forward, Backward }
	}
}
