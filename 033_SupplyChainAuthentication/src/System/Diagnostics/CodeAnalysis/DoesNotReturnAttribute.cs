/*
 * Declares the attribute that nullable flow analysis treats as marking a method that never returns
 * normally; it applies only to methods and is not inherited.
 */
namespace System.Diagnostics.CodeAnalysis {
    [AttributeUsage( AttributeTargets.Method, Inherited = false )]
    internal sealed class DoesNotReturnAttribute : Attribute {
        public DoesNotReturnAttribute() { }
    }
}
