namespace Bentley.NativeLogging
{
    /// <summary>
    /// The native logger (a C++ object) that NativeInteropProviderContext points at; only its address is held here.
    /// </summary>
    public struct ILogger
    {
    }
}
