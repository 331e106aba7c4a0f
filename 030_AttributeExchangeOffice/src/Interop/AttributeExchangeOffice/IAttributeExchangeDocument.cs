using System.Runtime.InteropServices;

namespace Interop.AttributeExchangeOffice
{
    // The attribute exchange host's document interface (its type library was not shipped): the members
    // AttrExchOfficeDocument and the Word, Excel and PowerPoint documents implement.
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("6A3E1C52-0F4B-4D8E-9B27-5C1D8E0A7F34")]
    [TypeIdentifier]
    public interface IAttributeExchangeDocument
    {
        [DispId(1)]
        void Open([In, MarshalAs(UnmanagedType.BStr)] string filePath, [In, MarshalAs(UnmanagedType.BStr)] string fileType, int writeAccess);

        [DispId(2)]
        void Close();

        [DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeValueCollection GetAttributeValueCollection();

        [DispId(4)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAttributeDefinitionCollection GetAttributeDefinitionCollection();

        [DispId(5)]
        int AddAttribute([In, MarshalAs(UnmanagedType.BStr)] string className, [In, MarshalAs(UnmanagedType.BStr)] string attribName, AttributeType attribType);
    }
}
