namespace PwdiProjectPresentation.ProjectShare
{
    /// <summary>
    /// Custom property of a ProjectShare file (name and value)
    /// </summary>
    public class CustomProperty
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
