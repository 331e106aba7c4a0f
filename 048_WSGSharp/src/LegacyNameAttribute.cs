using System;

namespace WSGSharp
{
    /// <summary>
    /// The former WSG class name of a type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct)]
    public class LegacyNameAttribute : Attribute
    {
        public LegacyNameAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }
}
