namespace Bentley.CONNECT.Analytics.UploadClient.Spi
{
    /// <summary>
    /// A plug-in's data layer, handed to the upload client's helpers.
    /// </summary>
    public interface IDataLayer
    {
    }
}
