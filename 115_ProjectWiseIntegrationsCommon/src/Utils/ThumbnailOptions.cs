/*
 * Bit flags for thumbnail requests that combine with "|"; for example, BiggerSizeOk | InCacheOnly
 * is 17.
 */
using ProjectWise.Integrations.Common.IRS;
using System;

namespace ProjectWise.Integrations.Common.Utils
{
    [Flags]
    public enum ThumbnailOptions
    {
        None = 0,
        BiggerSizeOk = 1 << 0,
        InMemoryOnly = 1 << 1,
        IconOnly = 1 << 2,
        ThumbnailOnly = 1 << 3,
        InCacheOnly = 1 << 4

    }

}
