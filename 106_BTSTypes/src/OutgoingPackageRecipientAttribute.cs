/*
 * Named, typed attribute on an outgoing package recipient, adding to Attribute the forward
 * relation to that recipient.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageRecipientAttribute : Attribute
    {
        #region Relations

        [RelatedClass("OPResp_Attrs", "OPRecip", Direction.Forward, false)]
        public OutgoingPackageRecipient PackageRecipient { get; set; }
        #endregion

        public OutgoingPackageRecipientAttribute() : base()
        { }
    }
}
