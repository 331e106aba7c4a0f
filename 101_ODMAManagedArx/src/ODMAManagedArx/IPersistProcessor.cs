/*
 * Declares one method that takes an IAcSmPersist object and returns a bool.
 */
using Interop.ACSMCOMPONENTS22Lib;

namespace ODMAManagedArx
{
    interface IPersistProcessor
    {
        bool ProcessPersist(IAcSmPersist pPersist);
    }
}
