/*
 * Walks every sheet, sheet view and nested subset of a sheet set depth-first and hands each one to
 * the matching IPersistProcessor. The walk runs inside the constructor, so creating an instance is
 * the whole call. Any processor may be null to skip that kind of component, and processor return
 * values are ignored.
 */
using Interop.ACSMCOMPONENTS24_1Lib;

namespace ODMAManagedArx
{
    class SheetSetIterator
    {
        private AcSmDatabase m_Db;
        private IPersistProcessor m_SheetProc, m_SheetViewProc, m_pSubsetProc;

        public SheetSetIterator(AcSmDatabase Db, IPersistProcessor pSheetViewProc, IPersistProcessor sheetProc, IPersistProcessor pSubsetProc)
        {
            m_Db = Db;
            m_SheetProc = sheetProc;
            m_SheetViewProc = pSheetViewProc;
            m_pSubsetProc = pSubsetProc;
            
            IterateSheetSet((m_Db.GetSheetSet() as IAcSmSheetSet).GetSheetEnumerator());
        }

        void IterateViews(IAcSmEnumSheetView e)
        {
            AcSmSheetView sv;
            while ((sv = e.Next()) != null)
            {
                IAcSmSheetView view = sv;
                m_SheetViewProc.ProcessPersist(view);
            }
        }

        void IterateSheetSet(IAcSmEnumComponent sheets)
        {
            IAcSmComponent comp;
            while((comp = sheets.Next()) != null)
            {
                if(comp is IAcSmSheet)
                {
                    IAcSmSheet sheet = comp as IAcSmSheet;
                    if (m_SheetProc != null)
                    {
                        m_SheetProc.ProcessPersist(sheet);
                    }
                    if(m_SheetViewProc != null)
                    {
                        // Views are enumerated only when a view processor exists, which also keeps
                        // IterateViews from calling a null processor.
                        IterateViews((sheet.GetSheetViews() as IAcSmSheetViews).GetEnumerator());
                    }
                }
                else if (comp is IAcSmSubset)
                {
                    IAcSmSubset subset = comp as IAcSmSubset;
                    if(m_pSubsetProc != null)
                    {
                        m_pSubsetProc.ProcessPersist(subset);
                    }
                    // The walk enters a subset whether or not a subset processor is set, so sheets
                    // in nested subsets are still reached.
                    IterateSheetSet(subset.GetSheetEnumerator());
                }
            }

        }
    }
}
