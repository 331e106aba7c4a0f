/*
 * Exposes additional reviews through GetDeleteClass, passing the client and class name straight to
 * its constructor.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseAdditionalReviewClass : GetDeleteClass<IncomingPackageItemResponseAdditionalReview>,
        IIncomingPackageItemResponseAdditionalReviewClass
    {
        public IncomingPackageItemResponseAdditionalReviewClass(Client client, string className) : base(client,
            className)
        {
        }
    }
}
