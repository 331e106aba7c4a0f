namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// Custom property of a shared file.
    /// </summary>
    public interface ICustomProperty
    {
        string Name { get; }
        string Value { get; }
        bool IsDeleted { get; }
    }
}
