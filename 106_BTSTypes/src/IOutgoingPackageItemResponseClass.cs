/*
 * Empty interface that applies IGetClass to OutgoingPackageItemResponse.
 */
namespace BTSTypes
{
    public interface IOutgoingPackageItemResponseClass : IGetClass<OutgoingPackageItemResponse>
    {
    }
}
