/*
 * Presents one reference row of a Reference.Buffer, reading through to the buffer at its stored
 * index on every access. Master and referenced documents come back as DocumentId objects built
 * from the stored GUIDs, and the redline state is derived from the flags.
 */
using System;

namespace ProjectWise.Reference
{
    public class Properties
    {
        private readonly Reference.Buffer Buff;
        private readonly uint Idx;

        internal Properties(Reference.Buffer buffer, uint idx)
        {
            Buff = buffer;
            Idx = idx;
        }

        public DocumentId MasterDocument
        {
            get
            {
                // A new DocumentId is built on every read, so two reads give separate objects made
                // from the same GUID.
                return new DocumentId(Buff.GetMasterGuid(Idx));
            }
        }

        public DocumentId ReferencedDocument
        {
            get
            {
                return new DocumentId(Buff.GetReferenceGuid(Idx));
            }
        }

        public UInt64 ElementId
        {
            get
            {
                return Buff.GetElementId(Idx);
            }
        }

        public Int32 MasterModelId
        {
            get
            {
                return Buff.GetMasterModelId(Idx);
            }
        }

        public Int32 ReferenceModelId
        {
            get
            {
                return Buff.GetReferenceModelId(Idx);
            }
        }

        public Int32 NestDepth
        {
            get
            {
                return Buff.GetNestDepth(Idx);
            }
        }

        public Int32 ReferenceType
        {
            get
            {
                return Buff.GetReferenceType(Idx);
            }
        }

        public Boolean IsRedline
        {
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
            get
            {
                // Shifting right by 5 and masking with 1 isolates that bit: flags 32 gives true,
                // flags 31 gives false, flags 96 gives true.
                return ((Buff.GetFlags(Idx) >> 5) & 1) != 0; //Redline item == bit 5 of flags
            }
        }
    }
} // namespace ProjectWise.Reference;
