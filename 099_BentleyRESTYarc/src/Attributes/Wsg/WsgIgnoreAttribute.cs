/*
 * Declares a data-free marker attribute for properties, allowed once per property and inherited.
 */
using System;

namespace Bentley.REST.Yarc.Attributes.Wsg
{
	[AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
	public class WsgIgnoreAttribute : Attribute
	{
		public WsgIgnoreAttribute()
		{
		}
	}
}
