namespace DmsApi
{
    /// <summary>
    /// Format a document can be saved in
    /// </summary>
    public class SaveFormat
    {
        public string Name { get; set; }

        public string Extension { get; set; }

        public string Description { get; set; }

        public static SaveFormat FromExtension(string extension)
        {
            return new SaveFormat() { Name = extension, Extension = extension };
        }
    }
}
