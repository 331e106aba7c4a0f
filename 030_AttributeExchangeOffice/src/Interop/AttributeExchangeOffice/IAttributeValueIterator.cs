/*
 * Steps through attribute values for a COM client and, unlike the definition iterator, can also
 * read and write the current value. Values cross the boundary as VARIANTs because of
 * UnmanagedType.Struct on object. SetValue takes its argument by reference, which appears as a
 * VARIANT pointer in the COM signature. Navigation through Next and Compare, and the Int32 access
 * flags, follow the same pattern as the definition iterator.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Interop.AttributeExchangeOffice
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("EEFFAE5D-E461-45CD-B71D-227212E1EC82")]
    [TypeIdentifier]
    public interface IAttributeValueIterator
    {
        [DispId(1)]
        void Next();

        [DispId(2)]
        Int32 Compare([In, MarshalAs(UnmanagedType.Interface)] IAttributeValueIterator b);

        [DispId(3)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetName();

        [DispId(4)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetClassName();

        [DispId(5)]
        AttributeType GetType();

        [DispId(6)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetValue();

        [DispId(7)]
        void SetValue(
            [In, MarshalAs(UnmanagedType.Struct)]
			ref object attribValue);

        [DispId(8)]
        Int32 GetIsReadable();

        [DispId(9)]
        Int32 GetIsWritable();
    }
}
