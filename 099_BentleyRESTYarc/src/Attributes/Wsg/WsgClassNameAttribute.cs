/*
 * Tags a class with one class-name string, read back through ClassName; it is allowed once per
 * class and inherited by subclasses.
 */
using System;

namespace Bentley.REST.Yarc.Attributes.Wsg
{
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class WsgClassNameAttribute : Attribute
	{
		public string ClassName { get; }

		public WsgClassNameAttribute(string className)
		{
			ClassName = className;
		}
	}
}
