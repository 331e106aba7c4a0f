/*
 * No own members; it inherits IGetClass for IncomingPackageItemResponseAdditionalReviewFile.
 */
namespace BTSTypes
{
    public interface IIncomingPackageItemResponseAdditionalReviewFileClass : IGetClass<IncomingPackageItemResponseAdditionalReviewFile>
    {
    }
}
