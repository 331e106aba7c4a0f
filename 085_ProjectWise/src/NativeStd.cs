namespace NativeStd
{
    /// <summary>The layout of the native vector of moniker handles (first, last, end of storage).</summary>
    internal unsafe struct cv
    {
        internal void** first;
        internal void** last;
        internal void** end;
    }
}
