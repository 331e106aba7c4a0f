namespace Bentley.Deliverables.Common
{
    /// <summary>The SQL type of a column of an attribute table.</summary>
    public interface ISqlType
    {
        Support.DataType Type { get; }
    }
}

namespace Bentley.Deliverables.Common.Support
{
    /// <summary>The kind of value a column holds.</summary>
    public enum DataType
    {
        String,
        Number,
        DateTime,
    }
}
