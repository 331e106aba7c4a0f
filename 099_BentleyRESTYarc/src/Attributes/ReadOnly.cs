/*
 * Declares a data-free marker attribute for properties, repeatable and inherited.
 */
using System;

namespace Bentley.REST.Yarc.Attributes
{
    [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = true)]
    public class ReadOnly : Attribute
    {
        public ReadOnly()
        {
        }
    }
}
