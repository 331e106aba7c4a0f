/*
 * Binds IGetDeleteClass to IncomingPackageItemResponseAdditionalReview and adds no members itself.
 */
namespace BTSTypes
{
    public interface IIncomingPackageItemResponseAdditionalReviewClass : IGetDeleteClass<IncomingPackageItemResponseAdditionalReview>
    {
    }
}
