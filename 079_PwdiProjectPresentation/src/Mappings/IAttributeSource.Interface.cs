/*
 * Declares a named source of attributes with an invalidation hook. It also declares a SourceType
 * enum whose first member, Model, is zero.
 */
using System.Collections.Generic;

namespace PwdiProjectPresentation.Mappings
{
    public interface IAttributeSource
    {
        string Name { get; }
        IEnumerable<IAttribute> Attributes { get; }
        object AttrSource { get; }
        string Type { get; }
        void InvalidateAttributes();
    }

    public enum SourceType
    {
        Model = 0,
       ViewParameter,
       Project,
       Environment,
       Family
    }
}
