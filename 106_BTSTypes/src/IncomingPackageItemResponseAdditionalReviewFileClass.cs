/*
 * Exposes additional review file links through GetClass, forwarding the client and class name
 * unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseAdditionalReviewFileClass : GetClass<IncomingPackageItemResponseAdditionalReviewFile>,
        IIncomingPackageItemResponseAdditionalReviewFileClass
    {
        public IncomingPackageItemResponseAdditionalReviewFileClass(Client client, string className) : base(client, className)
        {
        }
    }
}
