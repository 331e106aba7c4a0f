namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    /// <summary>
    /// This interface is needed for items being displayed in a lov.
    /// </summary>
    public interface IOptionViewModel
    {
        string DisplayName { get; }
        bool IsSelected { get; set; }
        bool IsEnabled { get; set; }
        int SortValue { get; }
    }
}
