using System;

namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Specific mode to open document item(file) in SE
    /// </summary>
    public enum ItemOpenMode
    {
        None = 0,

        Focus = 1,

        Markup = 2
    }
}
