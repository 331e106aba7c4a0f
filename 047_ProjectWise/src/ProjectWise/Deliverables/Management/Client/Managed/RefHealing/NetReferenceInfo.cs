/*
 * Flat record of one reference: element and model ids, referenced document GUID, file type,
 * nesting depth, flag bits and name offsets.
 */
using ProjectWise.Document;
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.RefHealing
{
    public struct NetReferenceInfo
    {
        public UInt64 refElemId;
        public Int32 masterModelId;
        public Guid refDocGuid;
        public Int32 refModelId;
        public FileType refType;
        public Int32 nestDepth;
        public ReferenceInfoFlags flags;
        /// <summary>
        /// Model and file names are held only as unsigned 32-bit offsets, not as strings.
        /// </summary>
        public UInt32 refModelNameOffset;
        public UInt32 refFileNameOffset;
    }

    /// <summary>
    /// Flags combine with |, e.g. 0x08 | 0x04 = 0x0C; bit 0x01 has no name.
    /// </summary>
    [Flags]
    public enum ReferenceInfoFlags
    {
        None = 0x00,
        DisplayRaster = 0x02,
        RefHasMoved = 0x04,
        OverlayAttachment = 0x08,
        ReferenceHasCopied = 0x10,
        RedlineRef = 0x20,
        UnderlayAttachment = 0x40,
        ViewportAttachment = 0x80
    }
}
