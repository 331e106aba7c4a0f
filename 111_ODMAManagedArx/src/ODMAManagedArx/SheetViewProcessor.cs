/*
 * Accepts only sheet views and reads the file name of each view's named view reference. It returns
 * false in every case and changes nothing.
 */
using Interop.ACSMCOMPONENTS24_1Lib;

namespace ODMAManagedArx
{
    class SheetViewProcessor : IPersistProcessor
    {
        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            IAcSmSheetView pSheetView = pPersist as IAcSmSheetView;
            if(pSheetView == null)
            {
                return false;
            }

            IAcSmAcDbViewReference pView = pSheetView.GetNamedView() as IAcSmAcDbViewReference;

            string sFile = pView.GetFileName();

            return false;
            
        }
    }
}
