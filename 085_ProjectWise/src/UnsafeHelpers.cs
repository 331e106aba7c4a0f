using System;

namespace ProjectWise
{
    /// <summary>Conversions of the native values that the DMS client functions hand out.</summary>
    internal static class UnsafeHelpers
    {
        internal static unsafe Guid ToGuid(Guid* guid)
        {
            if (null == guid)
            {
                throw new PwException();
            }
            return *guid;
        }
    }
}
