// The integrator types of 116's PWTypes.cs that no built file declares. That file stays out: its other types stand
// in the integrator's interop assembly (stubs/pwintegrator.Interop), whose members take them.
namespace PWIntegratorNet
{
    #region HRESULT enumeration
    internal enum HRESULT : int
    {
        S_OK = 0,
        E_NOTIMPL = -2147467263,
        E_NOINTERFACE = -2147467262,
        E_POINTER = -2147467261,
        E_ABORT = -2147467260,
        E_FAIL = -2147467259,
        E_UNEXPECTED = -2147418113,
        E_ACCESSDENIED = -2147024891,
        E_HANDLE = -2147024890,
        E_OUTOFMEMORY = -2147024882,
        E_INVALIDARG = -2147024809
    }
    #endregion

    #region AccessRightsFlags const

    internal enum AccessRightsFlags
    {
        ARF_None = 0x00000000,		//- no rights (only close)

        ARF_CNTRL = 0x00000001,		//- contol (unlimited rights to access the document)
        ARF_WRITE = 0x00000002,		//- right to write into the document
        ARF_READ = 0x00000004,		//- right to read from the document
        ARF_FWRITE = 0x00000008,		//- right to modify versions of the document
        ARF_FREAD = 0x00000010,		//- right to review versions of the document
        ARF_CREATE = 0x00000020,		//- right to create versions from the document
        ARF_DELETE = 0x00000040,		//- right to delete this document
        ARF_FREE = 0x00000080,		//- right to free the lock on the document
        ARF_CWST = 0x00000100,		//- right to create a workspace node for this document

        ARF_OWNER = 0x00000200,		//- the user is the owner of the document (Permissions and ownership)

        ARF_FULL = 0x0000ffff		//- combination of all rights
    }
    #endregion

    #region handle Visualization Constants

    public enum PWFeatureCommands
    {
        Open = 0,
        Update = 1
    }
    #endregion
}
