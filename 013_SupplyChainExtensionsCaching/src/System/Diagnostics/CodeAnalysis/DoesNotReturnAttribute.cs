#if !NETCOREAPP3_0
namespace System.Diagnostics.CodeAnalysis
{
    /// <summary>Specifies that a method will never return under any circumstance.</summary>
    [AttributeUsage(AttributeTargets.Method, Inherited = false)]
    internal sealed class DoesNotReturnAttribute : Attribute
    {
        /// <summary>Initializes a new instance of the <see cref="DoesNotReturnAttribute"/> class.</summary>
        public DoesNotReturnAttribute() { }
    }
}
#endif
