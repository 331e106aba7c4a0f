/*
 * Uses IGetUpdateClass for IncomingPackageItemResponse and declares nothing further.
 */
namespace BTSTypes
{
    public interface IIncomingPackageItemResponseClass : IGetUpdateClass<IncomingPackageItemResponse>
    {
    }
}
