/*
 * Binds IGetClass to OutgoingPackageItemResponseFile and adds no members.
 */
namespace BTSTypes
{
    public interface IOutgoingPackageItemResponseFileClass : IGetClass<OutgoingPackageItemResponseFile>
    {
    }
}
