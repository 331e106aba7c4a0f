namespace DmsApi
{
    /// <summary>
    /// Reference of a master document to another document
    /// </summary>
    public class ReferenceInformation
    {
        public string Odmaid { get; set; }

        /// <summary>
        /// OdmaId of the document that holds the reference
        /// </summary>
        public string MasterOdmaid { get; set; }

        public ulong ElementID { get; set; }

        public int ModelId { get; set; }

        public int MasterModelId { get; set; }

        public ReferenceTypes Type { get; set; }
    }
}
