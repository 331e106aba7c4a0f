/*
 * Review states with Pending and Rejected as single flag bits.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    [Flags]
    public enum ReviewState
    {
        None = 0,
        Pending = 1 << 0,// 1
        Rejected = 1 << 1,// 2
        /// <summary>
        /// 3 sets both bits, so HasFlag(Pending) is also true.
        /// </summary>
        Accepted = 3,
    }
}
