using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    /// <summary>
    /// This is an iterator that walks over the sheets of a sheet set.
    /// it uses IPersistProcessors which run on each persist item (sheet, subset, view)
    /// </summary>
    class SheetSetIterator
    {
        private AcSmDatabase m_Db = null; //current database
        private IPersistProcessor m_SheetProc = null; //the sheet processor
        private IPersistProcessor m_SheetViewProc = null; //the sheet view processor
        private IPersistProcessor m_pSubsetProc = null; //the subset processor

        /// <summary>
        /// The constructor, just walks over the persist sets that are known.
        /// </summary>
        /// <param name="Db">The current database</param>
        /// <param name="pSheetViewProc">The SheetView Processor (nullable)</param>
        /// <param name="sheetProc">The sheet processor (required)</param>
        /// <param name="pSubsetProc">The subset processor (nullable)</param>
        public SheetSetIterator(AcSmDatabase Db, IPersistProcessor pSheetViewProc, IPersistProcessor sheetProc, IPersistProcessor pSubsetProc)
        {
            this.m_Db = Db;
            this.m_SheetProc = sheetProc;
            this.m_SheetViewProc = pSheetViewProc;
            this.m_pSubsetProc = pSubsetProc;
            IterateSheetSet(Db.GetSheetSet().GetSheetEnumerator());
        }

        /// <summary>
        /// Iterate over the view entities of a sheet if any processsor for them was defined
        /// </summary>
        /// <param name="e">the enumerator of views of the sheet</param>
        private void IterateViews(IAcSmEnumSheetView e)
        {
            AcSmSheetView pView = null;
            while ((pView = e.Next()) != null)
            {
                m_SheetViewProc.ProcessPersist(pView);
            }
        }

        /// <summary>
        /// Walk through the sheet set that has been passed in and recursivly reach Sheets, subsets and views.
        /// </summary>
        /// <param name="sheets">the sheet enumerator.</param>
        private void IterateSheetSet(IAcSmEnumComponent sheets)
        {
            IAcSmComponent pComponent;

            while ((pComponent = sheets.Next()) != null)
            {
                if (pComponent is IAcSmSheet)
                {
                    IAcSmSheet pSheet = (IAcSmSheet)pComponent;
                    if (m_SheetProc != null)
                    {
                        m_SheetProc.ProcessPersist(pSheet);
                    }
                    if (m_SheetViewProc != null)
                    {
                        IterateViews(pSheet.GetSheetViews().GetEnumerator());
                    }
                }
                else if (pComponent is IAcSmSubset)
                {
                    IAcSmSubset pSubset = (IAcSmSubset)pComponent;
                    if (m_pSubsetProc != null)
                    {
                        m_pSubsetProc.ProcessPersist(pSubset);
                    }
                    IterateSheetSet(pSubset.GetSheetEnumerator());

                }
            }
        }
    }
}
