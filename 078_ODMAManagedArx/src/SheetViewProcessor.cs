using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// Used for getting the found data out without actually changing something.
    /// </summary>
    internal class SheetViewProcessor : IPersistProcessor
    {
        #region IPersistProcessor Members

        /// <summary>
        /// Just call Gets to get the data out if the persist item is a sheetview as defined in acsmcomponents.
        /// </summary>
        /// <param name="pPersist">The persist item to process.</param>
        /// <returns>False as nothing changes.</returns>
        public bool ProcessPersist(Interop.ACSMCOMPONENTS19Lib.IAcSmPersist pPersist)
        {
            IAcSmSheetView pView = pPersist as IAcSmSheetView;
            if (pView == null)
            {
                return false;
            }
            string s = pView.GetNamedView().GetFileName();
            return false;
        }
        #endregion
    }
}
