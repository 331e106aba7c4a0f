using System.Collections.Generic;

namespace DmsApi.Storage
{
    /// <summary>
    /// Reference collection for the document
    /// </summary>
    public class References : DocumentSet
    {
        protected override List<string> SetDocumentIds
        {
            get
            {
                return MasterDocument.DMS.References.GetAllSelectedReferences(MasterDocument.OdmaId);
            }
        }

        /// <summary>
        /// Read only list of current references
        /// </summary>
        public List<ReferenceInformation> ReferenceInformation
        {
            get
            {
                return MasterDocument.DMS.References.GetDirectReferences(MasterDocument.OdmaId);
            }
        }

        #region Methods

        Dictionary<ulong, ReferenceInformation> m_removedReferneces = new Dictionary<ulong, ReferenceInformation>();
        /// <summary>
        /// Adds reference
        /// </summary>
        /// <param name="reference"></param>
        /// <returns></returns>
        public bool Add(ReferenceInformation reference)
        {
            if (reference == null) return false;
            return MasterDocument.DMS.References.Add(MasterDocument.OdmaId, reference);
        }

        /// <summary>
        /// Modifies reference
        /// </summary>
        /// <param name="reference"></param>
        /// <returns></returns>
        public bool Update(ReferenceInformation reference)
        {
            if (reference == null) return false;
            return MasterDocument.DMS.References.Update(MasterDocument.OdmaId, reference);
        }

        /// <summary>
        /// Removes reference by its RefEldId
        /// </summary>
        /// <param name="refEldId"></param>
        /// <returns></returns>
        public bool Remove(ulong refEldId)
        {
            return Remove(Find(refEldId));
        }

        /// <summary>
        /// Removes reference
        /// </summary>
        /// <param name="reference"></param>
        /// <returns></returns>
        public bool Remove(ReferenceInformation reference)
        {
            if (reference == null) return false;
            if (MasterDocument.DMS.References.Remove(MasterDocument.OdmaId, reference))
            {
                //Keep reference info about removed linkset for possible restoring
                if (m_removedReferneces.ContainsKey(reference.ElementID)) m_removedReferneces[reference.ElementID] = reference;
                else m_removedReferneces.Add(reference.ElementID, reference);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Removes all references
        /// </summary>
        /// <returns></returns>
        public bool RemoveAll()
        {
            bool error = false;
            List<ReferenceInformation> removedReferences = new List<ReferenceInformation>();
            foreach (ReferenceInformation refInfo in this.ReferenceInformation)
            {
                if (MasterDocument.DMS.References.Remove(MasterDocument.OdmaId, refInfo)) removedReferences.Add(refInfo);
                else
                {
                    error = true;
                    break;
                }
            }

            if (error)
            {
                //Restoring removed references
                foreach (ReferenceInformation refInfo in removedReferences) Add(refInfo);
            }
            else
            {
                //Keep reference info about removed linksets for possible restoring
                foreach (ReferenceInformation refInfo in removedReferences)
                {
                    if (m_removedReferneces.ContainsKey(refInfo.ElementID)) m_removedReferneces[refInfo.ElementID] = refInfo;
                    else m_removedReferneces.Add(refInfo.ElementID, refInfo);
                }
            }

            return error == false;
        }

        /// <summary>
        /// Restores removed reference.
        /// </summary>
        public bool Restore(ulong refEldId)
        {
            if (m_removedReferneces.ContainsKey(refEldId)) return Add(m_removedReferneces[refEldId]);
            return false;
        }

        /// <summary>
        /// Finds reference information by RefEldId
        /// </summary>
        /// <param name="refEldId"></param>
        /// <returns></returns>
        public ReferenceInformation Find(ulong refEldId)
        {
            return MasterDocument.DMS.References.GetReferenceByRefElmId(MasterDocument.OdmaId, refEldId);
        }

        /// <summary>
        /// Finds references by hierarhy of RefEldIds
        /// </summary>
        /// <param name="refEldIds"></param>
        /// <returns></returns>
        public ReferenceInformation Find(List<ulong> refEldIds)
        {
            return MasterDocument.DMS.References.GetReferenceByHierarhy(MasterDocument.OdmaId, refEldIds);
        }

        /// <summary>
        /// Finds reference by reference OdmaId
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public ReferenceInformation Find(string odmaid)
        {
            foreach (ReferenceInformation refinfo in this.ReferenceInformation) if (refinfo.Odmaid == odmaid) return refinfo;
            return null;
        }

        public ReferenceInformation FindByModelId(int modelId)
        {
            foreach (ReferenceInformation refinfo in this.ReferenceInformation) if (refinfo.ModelId == modelId) return refinfo;
            return null;
        }

        public ReferenceInformation FindByMasterModelId(int modelId)
        {
            foreach (ReferenceInformation refinfo in this.ReferenceInformation) if (refinfo.MasterModelId == modelId) return refinfo;
            return null;
        }


        /// <summary>
        /// Forces inaccessible by write project reference be read only inside current document
        /// </summary>
        /// <param name="setReadOnly"></param>
        /// <returns></returns>
        public bool SetReadOnlyForInaccessible(bool setReadOnly)
        {
            return MasterDocument.DMS.References.SetReadOnlyForNotWriteableReferences(MasterDocument.OdmaId, setReadOnly);
        }

        /// <summary>
        /// Gets references of specified type
        /// </summary>
        /// <param name="refType"></param>
        /// <returns></returns>
        public List<ReferenceInformation> GetReferencesOfType(ReferenceTypes refType)
        {
            List<ReferenceInformation> result = new List<ReferenceInformation>();
            foreach (ReferenceInformation refInfo in this.ReferenceInformation) if (refInfo.Type == refType) result.Add(refInfo);
            return result;
        }

        #endregion /Methods

        /// <summary>
        /// Updates all or only directly referenced documents
        /// </summary>
        /// <param name="updateNested">Updates also nested references</param>
        public void UpdateReferenceDocuments(bool updateNested)
        {
            List<string> odmaids = new List<string>();
            if (updateNested) odmaids.AddRange(SetDocumentIds);
            else foreach (ReferenceInformation refinfo in this.ReferenceInformation) odmaids.Add(refinfo.Odmaid);

            foreach (string odmaid in odmaids)
            {
                if (Documents.ContainsKey(odmaid)) Documents[odmaid].UpdateLocalCopy(UpdateDocumentFlags.DoNotFetchReferences);
            }
        }

        public DmsDocument GetRefenceDocument(ReferenceInformation refinfo)
        {
            if (refinfo == null) return null;
            return Documents.ContainsKey(refinfo.Odmaid) ? Documents[refinfo.Odmaid] : null;
        }
    }
}
