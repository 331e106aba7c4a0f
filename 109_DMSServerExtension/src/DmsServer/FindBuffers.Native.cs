// The halves of the find buffers whose bodies were native: the values of the rows that a find hands back, each row
// being a row of a data buffer of the DMS server API.
using System.Collections.Generic;

namespace DMSServerExtension
{
    public unsafe partial class DmsFindItemBuffer
    {
        /// <summary>
        /// Returns the result row at ulIdx, or null if that row or property cannot be read from
        /// this find.
        /// </summary>
        private _FINDDOC_RESULT* Row(int lPropId, uint ulIdx)
        {
            initialize();
            // Null if there are no results, ulIdx is past the row count, lPropId is outside 0 to
            // m_propCount-1, or the property maps to column -1, meaning this find does not hold
            // it.
            if (null == m_hResults || ulIdx >= m_hResults->ulCount || lPropId < 0 || lPropId >= m_propCount || -1 == (int)m_propToColumn[lPropId])
                return null;
            // Pointer arithmetic: an ulIdx of 2 gives the third entry of pResults.
            return m_hResults->pResults + ulIdx;
        }

        public virtual int GetNumericProperty(int lPropId, uint ulIdx)
        {
            _FINDDOC_RESULT* row = Row(lPropId, ulIdx);
            // A null row gives 0, so a missing value cannot be told apart from a stored zero.
            return null == row ? 0 : Module1.aaApi_DmsDataBufferGetNumericProperty(row->hBuffer, lPropId, row->iRow);
        }

        /// <summary>
        /// The cast through uint zero-extends, so -1 becomes 4294967295 rather than a 64-bit
        /// all-ones value.
        /// </summary>
        public virtual ulong GetUint64Property(int lPropId, uint ulIdx) => (ulong)(uint)GetNumericProperty(lPropId, ulIdx);

        public virtual char* GetStringProperty(int lPropId, uint ulIdx)
        {
            _FINDDOC_RESULT* row = Row(lPropId, ulIdx);
            return null == row ? null : Module1.aaApi_DmsDataBufferGetStringProperty(row->hBuffer, lPropId, row->iRow);
        }

        public virtual _GUID* GetGuidProperty(int lPropId, uint ulIdx)
        {
            _FINDDOC_RESULT* row = Row(lPropId, ulIdx);
            return null == row ? null : Module1.aaApi_DmsDataBufferGetGuidProperty(row->hBuffer, lPropId, row->iRow);
        }
    }

    public unsafe partial class DmsFindDocBuffer
    {
        /// <summary>
        /// ulIdx is ignored; every read goes to the single row that m_result points at.
        /// </summary>
        public virtual int GetNumericProperty(int lPropId, uint ulIdx) =>
            null == m_result ? 0 : Module1.aaApi_DmsDataBufferGetNumericProperty(m_result->hBuffer, lPropId, m_result->iRow);

        public virtual ulong GetUint64Property(int lPropId, uint ulIdx) => (ulong)(uint)GetNumericProperty(lPropId, ulIdx);

        public virtual char* GetStringProperty(int lPropId, uint ulIdx) =>
            null == m_result ? null : Module1.aaApi_DmsDataBufferGetStringProperty(m_result->hBuffer, lPropId, m_result->iRow);

        public virtual _GUID* GetGuidProperty(int lPropId, uint ulIdx) =>
            null == m_result ? null : Module1.aaApi_DmsDataBufferGetGuidProperty(m_result->hBuffer, lPropId, m_result->iRow);
    }

    public unsafe partial class SearchJoinBuffer
    {
        /// <summary>The column of a property: the one the join's map names, else the property's own.</summary>
        private int Column(int lPropId)
        {
            int column;
            // If there is no map, or the map lacks the id, the id is its own column: with a map of
            // 5→2, property 5 reads column 2 and property 7 reads column 7.
            return null != m_propIdToIndex && Module1.MapOf(m_propIdToIndex).TryGetValue(lPropId, out column) ? column : lPropId;
        }

        /// <summary>
        /// The property id is translated to a column first, and ulIdx is ignored because the row
        /// comes from m_result.
        /// </summary>
        public virtual int GetNumericProperty(int lPropId, uint ulIdx) =>
            null == m_result ? 0 : Module1.aaApi_DmsDataBufferGetNumericProperty(m_result->hBuffer, Column(lPropId), m_result->iRow);

        public virtual ulong GetUint64Property(int lPropId, uint ulIdx) => (ulong)(uint)GetNumericProperty(lPropId, ulIdx);
    }
}
