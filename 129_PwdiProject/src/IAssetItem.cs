/*
 * Lets System and Zone expose a settable ParentAsset reference to an Asset.
 */
namespace PwdiProject
{
    public interface IAssetItem
    {
        Asset ParentAsset { get; set; }
    }
}
