namespace BTSTypes.PWAttributeTypes
{
    /// <summary>
    /// A DMS project attribute kept with the transmittal service project (name and value).
    /// </summary>
    public class PWAttribute
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
