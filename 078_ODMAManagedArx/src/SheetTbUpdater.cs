/*
 * Skips items from databases outside the manager's managed set (looked up by database handle) and
 * items that are not sheets, returning false for both. For sheets it calls the manager's
 * updateTBsInSheet with the type chosen at construction and returns that result.
 */
using System;
using System.Linq;
using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx
{
    class SheetTbUpdater : IPersistProcessor
    {
        SheetSetMgr m_mgr = null;
        TBUpdateType m_type = TBUpdateType.ALL;

        public SheetTbUpdater(SheetSetMgr mgr, TBUpdateType type)
        {
            m_mgr = mgr;
            m_type = type;
        }

        public bool ProcessPersist(IAcSmPersist pPersist)
        {
            //bail immediately if the database isn't managed
            string DbID = pPersist.GetDatabase().GetObjectId().GetHandle();
            if (m_mgr.m_ManagedDatabases.Contains(DbID) == false)
            {
                return false; //don't care about unmanaged databases
            }
            IAcSmSheet pSheet = pPersist as IAcSmSheet;
            if (pSheet == null)
            {
                return false;
            }
            return m_mgr.updateTBsInSheet(pSheet, m_type);
        }
    }
}
