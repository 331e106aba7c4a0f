/*
 * Holds a recipient's reply to an outgoing correspondence: a comment, templatable properties,
 * attached files, and the recipient it belongs to. The wrapper derives from GetClass.
 */
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingCorrespondenceResponse : BtsEntity
    {
        public string Comment { get; set; }
        /// <summary>
        /// Unlike the relationships beside it, TemplatableProperties has no RelatedClass attribute.
        /// It also uses TemplatableProperty rather than OutgoingPackageTemplatableProperty.
        /// </summary>
        public TemplatableProperty[] TemplatableProperties { get; set; }
        [RelatedClass("OutCorrResp_OutCorrRespFls", "OutCorrRespFl", Direction.Many)]
        public OutgoingCorrespondenceResponseFile[] Files { get; set; }
        [RelatedClass("OutCorr_OutCorrResp", "OutCorrRecip", Direction.One)]
        public OutgoingCorrespondenceRecipient Recipient { get; set; }
    }

    public class OutgoingCorrespondenceResponseClass : GetClass<OutgoingCorrespondenceResponse>, IOutgoingCorrespondenceResponseClass
    {
        public OutgoingCorrespondenceResponseClass(Client client, string className)
            : base(client, className)
        { }
    }
}
