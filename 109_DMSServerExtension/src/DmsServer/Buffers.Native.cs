// The halves of the smaller buffers whose bodies were native: criteria of a search, the members of a set, and the
// inherited values of a new folder.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    internal unsafe partial class DmsCriteriaBuffer
    {
        /// <summary>One criterion: its OR group, property id, GUID and text values, relation, flags and type.</summary>
        private class Criterion
        {
            public int Group, PropertyId, Relation, Flags, Type;
            /// <summary>
            /// Guid points to memory from new_delete.operator_new, and Text and Text2 point to
            /// HGlobal strings. All three are copies that this criterion owns and that only
            /// DisposeUnmanagedObjects frees. Each is null where the caller passed none.
            /// </summary>
            public _GUID* Guid;
            public char* Text, Text2;
        }

        /// <summary>
        /// A criterion's position in this list is the ulIdx the getters take. Criteria are only
        /// appended, and the list is emptied on disposal.
        /// </summary>
        private readonly List<Criterion> m_criteria = new List<Criterion>();

        public uint GetCount() => (uint)m_criteria.Count;

        /// <summary>Adds a criterion (the values are copied).</summary>
        public void AddCriterion(int groupIndex, int propertyId, _GUID* guid, char* text, int relation, int flags, int type, char* text2)
        {
            Criterion criterion = new Criterion { Group = groupIndex, PropertyId = propertyId, Relation = relation, Flags = flags, Type = type };
            if (null != guid)
            {
                // The GUID is copied, so the caller's memory may be released after the call. A
                // null guid leaves Guid null, and GetGuidProperty then returns null for this
                // criterion.
                criterion.Guid = (_GUID*)new_delete.operator_new((uint)sizeof(_GUID));
                *criterion.Guid = *guid;
            }
            // new string(text) reads up to the terminating NUL, and the copy goes to HGlobal
            // memory. The caller's string therefore does not have to outlive the call.
            criterion.Text = null == text ? null : (char*)Marshal.StringToHGlobalUni(new string(text));
            criterion.Text2 = null == text2 ? null : (char*)Marshal.StringToHGlobalUni(new string(text2));
            m_criteria.Add(criterion);
        }

        /// <summary>Columns 4 (property id), 7 (relation), 8 (flags), 9 (type); 3: the OR group.</summary>
        public int GetNumericProperty(int lPropId, uint ulIdx)
        {
            // An ulIdx at or beyond Count fails in the List indexer with
            // ArgumentOutOfRangeException. So does a value that becomes negative when cast to int.
            Criterion c = m_criteria[(int)ulIdx];
            switch (lPropId)
            {
                case 3: return c.Group;
                case 4: return c.PropertyId;
                case 7: return c.Relation;
                case 8: return c.Flags;
                case 9: return c.Type;
                // An unknown column id yields 0 rather than an error, so a 0 cannot be told apart
                // from a stored 0.
                default: return 0;
            }
        }

        /// <summary>
        /// The list is read only for column 5. For any other id the ternary returns null before
        /// indexing, so a bad index then does not throw.
        /// </summary>
        public _GUID* GetGuidProperty(int lPropId, uint ulIdx) => 5 == lPropId ? m_criteria[(int)ulIdx].Guid : null;

        /// <summary>
        /// Column 6 gives Text and column 10 gives Text2. The returned pointer stays owned by this
        /// buffer and is valid only until disposal.
        /// </summary>
        public char* GetStringProperty(int lPropId, uint ulIdx) => 6 == lPropId ? m_criteria[(int)ulIdx].Text : 10 == lPropId ? m_criteria[(int)ulIdx].Text2 : null;

        private void DisposeUnmanagedObjects()
        {
            // This guard makes a second dispose a no-op, so the per-criterion memory is never
            // freed twice.
            if (m_disposed)
                return;
            foreach (Criterion c in m_criteria)
            {
                new_delete.operator_delete(c.Guid);
                // Marshal.FreeHGlobal does nothing for a zero pointer, so criteria without text
                // need no check.
                Marshal.FreeHGlobal((IntPtr)c.Text);
                Marshal.FreeHGlobal((IntPtr)c.Text2);
            }
            // Clearing makes GetCount return 0 after disposal, and a later index then fails
            // instead of reaching freed memory.
            m_criteria.Clear();
            // The native buffer is freed only when this object owns it. Otherwise the handle is
            // just dropped.
            if (m_owned && null != m_hBuffer)
                Module1.aaApi_DmsDataBufferFree(m_hBuffer);
            m_hBuffer = null;
            m_disposed = true;
        }
    }

    internal unsafe partial class DmsSetMemberBuffer
    {
        private readonly int m_setProjectId;
        private readonly int m_setDocumentId;

        /// <summary>The members of the set that a document (folder and document id) is; read on first use.</summary>
        public DmsSetMemberBuffer(DMSSession session, int setProjectId, int setDocumentId)
        {
            m_session = session;
            m_dmsH = session.Handle;
            m_setProjectId = setProjectId;
            m_setDocumentId = setDocumentId;
            // A count of -1 marks the members as unread. InitializeIds replaces it with the number
            // of members, not counting the set itself.
            m_count = -1;
            InitializeIds();
        }

        /// <summary>
        /// Reads the set's members from the data source's table "setmembers" (set's folder, set's document, member's
        /// folder, member's document): the members first, then the set itself; the GUIDs of each.
        /// </summary>
        private void InitializeIds()
        {
            // m_ids is non-null once the members have been read, so this read happens at most
            // once.
            if (null != m_ids)
                return;
            List<dms_docid_stc> ids = new List<dms_docid_stc>();
            // The filter names the set's folder and document in columns 1 and 2. For example, set
            // 12/345 gives "1=12;2=345". The invariant culture keeps the numbers free of
            // culture-specific formatting.
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("setmembers", string.Format(CultureInfo.InvariantCulture, "1={0};2={1}", m_setProjectId, m_setDocumentId));
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(rows); i++)
                    ids.Add(new dms_docid_stc { proj = Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 3, i), item = Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 4, i) });
            }
            finally
            {
                // The result buffer is freed in finally, so it is released even if a property read
                // throws.
                Module1.aaApi_DmsDataBufferFree(rows);
            }
            // m_count excludes the set itself, which is appended next at index m_count. With 3
            // members, m_count is 3, both arrays hold 4 entries, and the set sits at index 3.
            m_count = ids.Count;
            ids.Add(new dms_docid_stc { proj = m_setProjectId, item = m_setDocumentId });
            m_ids = (dms_docid_stc*)new_delete.operator_new_array((uint)(sizeof(dms_docid_stc) * ids.Count));
            for (int i = 0; i < ids.Count; i++)
                m_ids[i] = ids[i];
            // m_guids runs parallel to m_ids: entry i is the GUID of the document at m_ids[i].
            m_guids = (_GUID*)new_delete.operator_new_array((uint)(sizeof(_GUID) * ids.Count));
            for (int i = 0; i < ids.Count; i++)
            {
                _DMSBUFFER* document = Module1.aaApi_SelectDocumentDataBuffer(ids[i].proj, ids[i].item);
                try
                {
                    _GUID* guid = Module1.aaApi_DmsDataBufferGetGuidProperty(document, DmsColumns.DocumentGuid, 0);
                    // The GUID is copied out before the buffer that holds it is freed. Where the
                    // API returns no GUID, the slot gets default(_GUID) instead of failing.
                    m_guids[i] = null == guid ? default(_GUID) : *guid;
                }
                finally
                {
                    Module1.aaApi_DmsDataBufferFree(document);
                }
            }
        }
    }

    internal unsafe partial class DmsFolderTemplateBuffer
    {
        /// <summary>A new folder inherits its parent's environment (column 21), workflow (7) and storage (4).</summary>
        private void CalculateInheritedProperties(RepositoryConnection connection, ulong dmsH, int parentFolderId)
        {
            // A parent id of 0 or less has no row to inherit from, and the three fields keep
            // whatever values they already had.
            if (parentFolderId <= 0)
                return;
            _DMSBUFFER* parent = Module1.aaApi_SelectProjectDataBuffer(0, parentFolderId);
            try
            {
                // With no row for the parent, nothing is inherited; the finally block still frees
                // the buffer.
                if (Module1.aaApi_DmsDataBufferGetCount(parent) <= 0)
                    return;
                m_environmentId = Module1.aaApi_DmsDataBufferGetNumericProperty(parent, 21, 0);
                m_workflowId = Module1.aaApi_DmsDataBufferGetNumericProperty(parent, 7, 0);
                m_storageId = Module1.aaApi_DmsDataBufferGetNumericProperty(parent, 4, 0);
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(parent);
            }
        }
    }
}
