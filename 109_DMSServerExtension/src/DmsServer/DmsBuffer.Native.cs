// The half of DmsBuffer whose bodies were native: the rows of a data buffer of the DMS server API.
namespace DMSServerExtension
{
    internal unsafe partial class DmsBuffer
    {
        public virtual uint GetCount()
        {
            int count = Module1.aaApi_DmsDataBufferGetCount(GetBuffer());
            return count < 0 ? 0u : (uint)count;
        }

        public virtual int GetNumericProperty(int lPropId, uint ulIdx) => Module1.aaApi_DmsDataBufferGetNumericProperty(GetBuffer(), lPropId, (int)ulIdx);

        public virtual ulong GetUint64Property(int lPropId, uint ulIdx) => (ulong)(uint)Module1.aaApi_DmsDataBufferGetNumericProperty(GetBuffer(), lPropId, (int)ulIdx);

        public virtual char* GetStringProperty(int lPropId, uint ulIdx) => Module1.aaApi_DmsDataBufferGetStringProperty(GetBuffer(), lPropId, (int)ulIdx);

        public virtual _GUID* GetGuidProperty(int lPropId, uint ulIdx) => Module1.aaApi_DmsDataBufferGetGuidProperty(GetBuffer(), lPropId, (int)ulIdx);

        /// <summary>Frees the buffer where this object owns it.</summary>
        private void FreeBuffer()
        {
            if (!m_disposed && m_owned && null != m_hBuffer)
                Module1.aaApi_DmsDataBufferFree(m_hBuffer);
            m_hBuffer = null;
            m_disposed = true;
        }
    }
}
