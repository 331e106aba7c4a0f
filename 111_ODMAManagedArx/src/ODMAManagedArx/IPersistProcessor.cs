/*
 * Declares a callback that handles one IAcSmPersist object and returns a boolean.
 */
using Acsm = Interop.ACSMCOMPONENTS24_1Lib;

namespace ODMAManagedArx
{
    interface IPersistProcessor
    {
        bool ProcessPersist (Acsm.IAcSmPersist pPersist);
    }         
}
