using System;
using System.Linq;
using System.Runtime.InteropServices;
using ProjectWise.Document;

namespace TransmittalLib.RefHealing {
    [StructLayout(LayoutKind.Sequential)]
    public struct NetReferenceInfo {
        /// <summary>
        /// Element Id of the reference element itself.
        /// </summary>
        public ulong refElemId;
        /// <summary>
        /// Synthetic model Id of the model in which the reference is contained.
        /// </summary>
        public int masterModelId;
        /// <summary>
        /// GUID of the file that is the target of the reference file.
        /// </summary>
        public Guid refDocGuid;
        /// <summary>
        /// Synthetic model Id of the model that the reference loads.
        /// </summary>
        public int refModelId;
        public FileType refType;
        /// <summary>
        /// How deeply nested this reference is from the master model.  0 for the master model itself,
        /// and each subsequent level of reference is 1 further down.
        /// </summary>
        public int nestDepth;
        public ReferenceInfoFlags flags;
        public uint refModelNameOffset;
        public uint refFileNameOffset;
    }
    /// <summary>
    /// These are the known reference info flags.
    /// </summary>
    [Flags]
    public enum ReferenceInfoFlags {
        None = 0,
        DisplayRaster = 0x02,
        RefHasMoved = 0x04,
        OverlayAttachment = 0x08,
        ReferenceHasCopied = 0x10,
        RedlineRef = 0x20,
        UnderlayAttachment = 0x40,
        ViewportAttachment = 0x80,
    }
}
