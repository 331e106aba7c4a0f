/*
 * Reads reference records from a native buffer handle supplied by the caller; unlike the other
 * buffers it selects nothing itself. Each getter passes a fixed property code and uses the base
 * reader matching the field's type: 64-bit for the element id, GUID for the master and reference
 * documents, and 32-bit numeric for the rest.
 */
using System;

namespace ProjectWise.Reference
{
    public sealed class Buffer : ProjectWise.Buffer
    {
        internal unsafe Buffer(void* e)
            : base(e)
        {
        }

        public UInt64 GetElementId(uint ulIdx)
        {
            return GetUint64Property(1, ulIdx);
        }

        public Guid GetMasterGuid(uint ulIdx)
        {
            return GetGuidProperty(2, ulIdx);
        }

        public Int32 GetMasterModelId(uint ulIdx)
        {
            return GetNumericProperty(3, ulIdx);
        }

        public Guid GetReferenceGuid(uint ulIdx)
        {
            return GetGuidProperty(4, ulIdx);
        }

        public Int32 GetReferenceModelId(uint ulIdx)
        {
            return GetNumericProperty(5, ulIdx);
        }

        public Int32 GetNestDepth(uint ulIdx)
        {
            return GetNumericProperty(6, ulIdx);
        }

        public Int32 GetReferenceType(uint ulIdx)
        {
            return GetNumericProperty(7, ulIdx);
        }

        public Int32 GetFlags(uint ulIdx)
        {
            return GetNumericProperty(8, ulIdx);
        }

        /// <summary>
        /// The getters use literal codes equal to these members.
        /// </summary>
        public enum Property
        {
            FLAGS = 8,
            REFERENCE_TYPE = 7,
            NEST_DEPTH = 6,
            REFERENCE_MODEL_ID = 5,
            REFERENCE_GUID = 4,
            MASTER_MODEL_ID = 3,
            MASTER_GUID = 2,
            ELEM_ID = 1,
        }
    }
} // namespace ProjectWise.Reference;
