namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Severity of a validation result, in rising order
    /// </summary>
    public enum ErrorSeverity
    {
        Regular,
        Information,
        Warning,
        Error,
        Info = Information
    }
}
