namespace DmsApi
{
    /// <summary>
    /// Attribute of a document in an attribute mapping
    /// </summary>
    public class AttributeInfo
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
