using DmsApi.Interfaces;
using System.Collections.Generic;

namespace DmsApi.Storage
{
    public class Satellites : DocumentSet
    {
        protected override List<string> SetDocumentIds
        {
            get
            {
                return MasterDocument.DMS.Satellites.GetAll(MasterDocument.OdmaId);
            }
        }

        /// <summary>
        /// Adds document to linkset
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public bool Add(DmsDocument doc)
        {
            return MasterDocument.DMS.Satellites.Add(MasterDocument.OdmaId, doc.OdmaId);
        }

        /// <summary>
        /// Adds document to linkset
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public bool Add(string odmaid)
        {
            return MasterDocument.DMS.Satellites.Add(MasterDocument.OdmaId, odmaid);
        }

        /// <summary>
        /// Removes document from the linkset
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public bool Remove(string odmaid)
        {
            return MasterDocument.DMS.Satellites.Remove(MasterDocument.OdmaId, odmaid);
        }

        /// <summary>
        /// Checks if current satellite is contained in the linkset
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public bool Contains(string odmaid)
        {
            return MasterDocument.DMS.Satellites.Find(MasterDocument.OdmaId, odmaid);
        }

        /// <summary>
        /// Locks all satellites documents
        /// </summary>
        /// <returns></returns>
        public bool Lock()
        {
            return MasterDocument.DMS.Satellites.LockAll(MasterDocument.OdmaId);

        }

        /// <summary>
        /// Unlocks all satellites documents
        /// </summary>
        /// <returns></returns>
        public bool UnLock()
        {
            return MasterDocument.DMS.Satellites.UnLockAll(MasterDocument.OdmaId);
        }

        /// <summary>
        /// Free all satellites documents
        /// </summary>
        /// <returns></returns>
        public bool Free()
        {
            return MasterDocument.DMS.Satellites.FreeAll(MasterDocument.OdmaId);
        }
    }
}
