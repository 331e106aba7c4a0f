/*
 * Holds one document in a transmittal: its ProjectWise item, binding, file and folder identifiers,
 * type, missing and reference flags, and attribute values that each pair an attribute Guid with an
 * untyped value.
 */
using System;

namespace TransmittalTypes
{
    public class PWTrDocument : IGuidObject
    {
        #region Properties

        public System.Guid PwItemId;

        public System.Guid BindingId;

        public string Name;

        public System.Guid FileId;

        public string FileName;

        public string FileUri;

        public int FolderId;

        public PWTrDocType DocumentType;

        public PWTrDocumentAttribute[] DisplayValues;
        
        public bool IsMissing;
        public bool IsRefMaster;

        #endregion

        #region Implement interface GuidObject
        public System.Guid ItemId { get; set; }

        /// <summary>
        /// Starts at -1 until a sequence number is assigned.
        /// </summary>
        public int PwSequenceNo = -1;
        #endregion
    }

    public class PWTrDocumentAttribute
    {
        #region Variables
        public Guid AttributeId;

        public object Value;
        #endregion
    }
}
