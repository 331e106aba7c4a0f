/*
 * Declares no members beyond IGetClass applied to IncomingPackageFolder.
 */
namespace BTSTypes
{
    public interface IIncomingPackageFolderClass : IGetClass<IncomingPackageFolder>
    {
    }
}
