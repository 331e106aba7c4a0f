/*
 * Hands out Begin and End iterators over attribute values. WordValueCollection implements it for
 * Word documents by wrapping the open WordprocessingDocument.
 */
using System.Runtime.InteropServices;

namespace Interop.AttributeExchangeOffice
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("775D20D5-D591-493B-8DCB-0BC713E5D2F7")]
    [TypeIdentifier]
    public interface IAttributeValueCollection
    {
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeValueIterator Begin();

        [DispId(2)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeValueIterator End();
    }
}
