/*
 * Describes one named attribute whose value is read and written as a string.
 */
using System;

namespace PwdiProjectPresentation.Mappings
{
    public interface IAttribute
    {
        string Name { get; }
        Type Type { get; }
        string Value { set; get; }
        string DisplayName { get; }
        string AttributeType { get; }
    }
}
