/*
 * Tracks references by element id and keeps two pending tables of references to add and to delete,
 * keyed by that id. A new RefInfo starts as an attachment with an empty path and ODMA id;
 * SetReferenceType switches it between overlay and attachment and writes a trace line, and
 * IsOverlay reads the kind back. RefInfoCache keeps each id in at most one of its two tables:
 * adding drops any pending delete for that id and deleting drops any pending add, so the last call
 * for an id wins.
 */
using System;
using System.Collections;
using PWIntegratorNet;

namespace DS
{
    [Serializable]
    public class RefInfo
    {
        public RefInfo(UInt64 uiRefElmId)
        {
            RefElmId = uiRefElmId;
            Type = ReferenceType.Attachment;
            ReferencePath = "";
            ReferenceODMAID = "";
            ElementID = null;
        }
        public System.UInt64 RefElmId;
        /// <summary>
        /// Internal, so code outside this assembly can change the kind only through
        /// SetReferenceType and read it only through IsOverlay.
        /// </summary>
        internal PWIntegratorNet.ReferenceType Type;
        public Guid referenceGuid;
        public string ReferencePath;
        public string ReferenceODMAID;
        public object ElementID;

        public void SetReferenceType(bool bOverlay)
        {
            if (bOverlay)
            {
                Type = PWIntegratorNet.ReferenceType.Overlay;
                Logger.WriteTrace("Reference:" + RefElmId.ToString() + " is overlay");
            }
            else
            {
                Type = PWIntegratorNet.ReferenceType.Attachment;
                Logger.WriteTrace("Reference:" + RefElmId.ToString() + " is attach");
            }
        }

        public bool IsOverlay
        {
            get
            {
                if (ReferenceType.Overlay == Type)
                    return true;
                else
                    return false;
            }
        }
    }
    [Serializable]
    class RefInfoCache
    {
        public Hashtable ReferencesToAdd = new Hashtable();
        public Hashtable ReferencesToDelete = new Hashtable();
        public void AddReference(RefInfo ri)
        {
            // A repeated id replaces the stored RefInfo, so the latest object for an element is
            // kept.
            if (!ReferencesToAdd.Contains(ri.RefElmId))
            {
                ReferencesToAdd.Add(ri.RefElmId, ri);
            }
            else
            {
                ReferencesToAdd[ri.RefElmId] = ri;
            }

            // Removing the pending delete here keeps the id out of both tables at once.
            if (ReferencesToDelete.Contains(ri.RefElmId))
            {
                ReferencesToDelete.Remove(ri.RefElmId);
            }
        }

        public void DeleteReference(RefInfo ri)
        {
            if (!ReferencesToDelete.Contains(ri.RefElmId))
            {
                ReferencesToDelete.Add(ri.RefElmId, ri);
            }
            else
            {
                ReferencesToDelete[ri.RefElmId] = ri;
            }

            if (ReferencesToAdd.Contains(ri.RefElmId))
            {
                ReferencesToAdd.Remove(ri.RefElmId);
            }
        }
    }
}
