namespace TransmittalLib.Helpers
{
    /// <summary>
    /// Holds a value that a callback sets and its caller reads later (a value type cannot be captured by reference in
    /// an async method): TransmittalDownloadClient stores the download's total size here while it receives.
    /// </summary>
    public class ValueWrapper<T>
    {
        public T Value { get; set; }
    }
}
