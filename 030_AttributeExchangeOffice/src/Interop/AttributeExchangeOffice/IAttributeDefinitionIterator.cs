/*
 * Steps through attribute definitions for a COM client. Next moves forward, and Compare checks the
 * position against another iterator such as a collection's End. The getters report the current
 * attribute's name, class, type and access, with readability and writability returned as Int32
 * flags instead of bool.
 */
using System;
using System.Runtime.InteropServices;

namespace Interop.AttributeExchangeOffice
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("26D4ACB9-4CFC-4419-8899-484E4F26F167")]
    [TypeIdentifier]
    public interface IAttributeDefinitionIterator
    {
        [DispId(1)]
        void Next();

        [DispId(2)]
        Int32 Compare([In, MarshalAs(UnmanagedType.Interface)] IAttributeDefinitionIterator b);

        [DispId(3)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetName();

        [DispId(4)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetClassName();

        [DispId(5)]
        AttributeType GetType();

        [DispId(6)]
        Int32 GetIsReadable();

        [DispId(7)]
        Int32 GetIsWritable();
    }
}
