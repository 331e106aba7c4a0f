using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
  /// <summary>
  /// Recipient's response to an incoming correspondence, with a comment, templatable property
  /// values and attached files.
  /// </summary>
  public class IncomingCorrespondenceResponse : BtsEntity
  {
    public string Comment { get; set; }

    [RelatedClass("IncCorrResp_TmplProps", "PckgItemAttr")]
    public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }

    [RelatedClass("IncCorrResp_IncCorrRespFls", "IncCorrRespFl")]
    public IncomingCorrespondenceResponseFile[] Files { get; set; }

    [RelatedClass("IncCorrRecip_IncCorrResp", "IncCorrRecip", Direction.Backward, false)]
    public IncomingCorrespondenceRecipient Recipient { get; set; }
  }
}
