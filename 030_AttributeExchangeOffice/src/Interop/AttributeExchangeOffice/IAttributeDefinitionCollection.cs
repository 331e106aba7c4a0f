/*
 * Gives a COM client a Begin and End pair of definition iterators, in the style of a C++ range:
 * the caller advances a copy of Begin with Next and checks it against End with Compare.
 */
using System.Runtime.InteropServices;

namespace Interop.AttributeExchangeOffice
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("DCDF6ED6-81E1-4F2F-AC09-8D4EEB313AD7")]
    [TypeIdentifier]
    public interface IAttributeDefinitionCollection
    {
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeDefinitionIterator Begin();        

        [DispId(2)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeDefinitionIterator End();        
    }
}
