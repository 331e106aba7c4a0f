/*
 * A possible response to package items, tied to one incoming package.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackagePossibleItemResponse : PurposeResponse
    {
        [RelatedClass("IP_IPResps", "IP", Direction.One)]
        public IncomingPackage Package { get; set; }
    }
}
