// Stand-in for the DMS client's reference, satellite and workflow operations over the folder-tree data source
// (see DataSource.cs): a master's references are its `ref.<element id>=<odmaid>|<type>|<model>|<master model>`
// lines, its satellites the `sat.<odmaid>=` lines. The data source has no workflows.
using System;
using System.Collections.Generic;
using System.Linq;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    internal class ReferenceOperations : IReferenceOperations, ISatelliteOperations, IWorkflowOperations
    {
        const string RefPrefix = "ref.";
        const string SatPrefix = "sat.";
        readonly Provider m_provider;
        DataSource Data { get { return m_provider.Data; } }

        public ReferenceOperations(Provider provider)
        {
            m_provider = provider;
        }

        Props PropsOf(string odmaid)
        {
            string file = Data.DocFile(odmaid);
            return file == null ? null : Data.DocProps(file);
        }

        static ReferenceInformation Parse(string master, string key, string value)
        {
            string[] parts = value.Split('|');
            ReferenceTypes type;
            int model, masterModel;
            return new ReferenceInformation()
            {
                MasterOdmaid = master,
                ElementID = ulong.Parse(key.Substring(RefPrefix.Length)),
                Odmaid = parts[0],
                Type = parts.Length > 1 && Enum.TryParse(parts[1], out type) ? type : ReferenceTypes.None,
                ModelId = parts.Length > 2 && int.TryParse(parts[2], out model) ? model : 0,
                MasterModelId = parts.Length > 3 && int.TryParse(parts[3], out masterModel) ? masterModel : 0
            };
        }

        public bool Add(string masterOdmaid, ReferenceInformation refinfo)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null || refinfo == null || Data.DocFile(refinfo.Odmaid) == null) return false;
            p[RefPrefix + refinfo.ElementID] = refinfo.Odmaid + "|" + (int)refinfo.Type + "|" + refinfo.ModelId + "|" + refinfo.MasterModelId;
            p.Save();
            return true;
        }

        public bool Update(string masterOdmaid, ReferenceInformation refinfo)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null || refinfo == null || p[RefPrefix + refinfo.ElementID] == null) return false;
            return Add(masterOdmaid, refinfo);
        }

        public bool Remove(string masterOdmaid, ReferenceInformation refinfo)
        {
            return refinfo != null && Remove(masterOdmaid, refinfo.ElementID);
        }

        public bool Remove(string masterOdmaid, ulong refElmId)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null || p[RefPrefix + refElmId] == null) return false;
            p[RefPrefix + refElmId] = null;
            p.Save();
            return true;
        }

        public ReferenceInformation GetReferenceByRefElmId(string masterOdmaid, ulong refElmId)
        {
            Props p = PropsOf(masterOdmaid);
            string value = p == null ? null : p[RefPrefix + refElmId];
            return value == null ? null : Parse(masterOdmaid, RefPrefix + refElmId, value);
        }

        public ReferenceInformation GetReferenceByHierarhy(string masterOdmaid, List<ulong> refElmIdsPath)
        {
            ReferenceInformation found = null;
            string master = masterOdmaid;
            foreach (ulong id in refElmIdsPath)
            {
                found = GetReferenceByRefElmId(master, id);
                if (found == null) return null;
                master = found.Odmaid;
            }
            return found;
        }

        public List<ReferenceInformation> GetDirectReferences(string masterOdmaid)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null) return new List<ReferenceInformation>();
            return p.Items.Where(kv => kv.Key.StartsWith(RefPrefix)).Select(kv => Parse(masterOdmaid, kv.Key, kv.Value)).ToList();
        }

        public bool SetReadOnlyForNotWriteableReferences(string masterOdmaid, bool setReadOnly)
        {
            return PropsOf(masterOdmaid) != null;
        }

        public List<string> GetAllSelectedReferences(string masterOdmaid)
        {
            List<string> result = new List<string>();
            Stack<string> pending = new Stack<string>();
            pending.Push(masterOdmaid);
            while (pending.Count > 0)
            {
                foreach (ReferenceInformation refinfo in GetDirectReferences(pending.Pop()))
                {
                    if (result.Contains(refinfo.Odmaid) || refinfo.Odmaid == masterOdmaid) continue;
                    result.Add(refinfo.Odmaid);
                    pending.Push(refinfo.Odmaid);
                }
            }
            return result;
        }

        public List<ReferenceInformation> GetReferencesTo(string documentOdmaid)
        {
            List<ReferenceInformation> result = new List<ReferenceInformation>();
            foreach (string file in Data.AllDocuments())
            {
                string master = Data.DocOdmaid(file);
                result.AddRange(GetDirectReferences(master).Where(r => r.Odmaid == documentOdmaid));
            }
            return result;
        }

        // ---- ISatelliteOperations

        bool SetSatellite(string masterOdmaid, string satelliteOdmaid, string value)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null || Data.DocFile(satelliteOdmaid) == null) return false;
            p[SatPrefix + satelliteOdmaid] = value;
            p.Save();
            return true;
        }

        bool Add(string masterOdmaid, string satelliteOdmaid) { return SetSatellite(masterOdmaid, satelliteOdmaid, ""); }
        bool ISatelliteOperations.Add(string masterOdmaid, string satelliteOdmaid) { return Add(masterOdmaid, satelliteOdmaid); }
        bool ISatelliteOperations.Remove(string masterOdmaid, string satelliteOdmaid) { return Find(masterOdmaid, satelliteOdmaid) && SetSatellite(masterOdmaid, satelliteOdmaid, null); }

        public bool Find(string masterOdmaid, string satelliteOdmaid)
        {
            Props p = PropsOf(masterOdmaid);
            return p != null && p[SatPrefix + satelliteOdmaid] != null;
        }

        public List<string> GetAll(string masterOdmaid)
        {
            Props p = PropsOf(masterOdmaid);
            if (p == null) return new List<string>();
            return p.Items.Where(kv => kv.Key.StartsWith(SatPrefix)).Select(kv => kv.Key.Substring(SatPrefix.Length)).ToList();
        }

        public bool LockAll(string masterOdmaid)
        {
            bool ok = true;
            foreach (string sat in GetAll(masterOdmaid)) ok &= m_provider.Document.Lock(sat);
            return ok;
        }

        public bool UnLockAll(string masterOdmaid)
        {
            bool ok = true;
            foreach (string sat in GetAll(masterOdmaid)) ok &= m_provider.Document.UnLock(sat, true);
            return ok;
        }

        public bool FreeAll(string masterOdmaid)
        {
            bool ok = true;
            foreach (string sat in GetAll(masterOdmaid)) ok &= m_provider.Document.Free(sat);
            return ok;
        }

        // ---- IWorkflowOperations

        public Workflow GetFolderWorkflow(string odmaid, List<Workflow> knownWorkflows) { return null; }
        public bool SetFolderWorkFlow(string odmaid, Workflow workflow) { return false; }
        public bool SetDocumentState(string odmaid, WorkflowState state, string comment) { return false; }
        public bool SetNextDocumentState(string odmaid, Workflow workflow) { return false; }
        public bool SetPreviousDocumentState(string odmaid, Workflow workflow) { return false; }
        public List<WorkflowState> GetWorkflowStates(Workflow workflow) { return new List<WorkflowState>(); }
        public WorkflowState GetDocumentWorkflowState(string odmaid, List<WorkflowState> workflowstates) { return null; }
    }
}
