/*
 * Possible response for an outgoing package, adding to PurposeResponse a forward relation to its
 * OutgoingPackage.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackagePossibleItemResponse : PurposeResponse
    {
        #region Relations

        [RelatedClass("OP_OPResps", "OP", Direction.Forward, false)]
        public OutgoingPackage Package { get; set; }

        #endregion

        public OutgoingPackagePossibleItemResponse() : base()
        {
        }
    }
}
