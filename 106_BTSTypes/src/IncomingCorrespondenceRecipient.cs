using System;
using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// One recipient of an incoming correspondence, with acknowledgement, response and rejection
  /// dates, its response and its project participant.
  /// </summary>
  public class IncomingCorrespondenceRecipient : BtsEntity
  {
    public bool IsAcknowledgeRequired { get; set; }
    public bool IsResponseRequired { get; set; }
    /// <summary>
    /// These nullable dates record when each action happened and stay null until it does.
    /// </summary>
    public DateTime? AcknowledgedDate { get; set; }
    public DateTime? RespondedDate { get; set; }
    public DateTime? RejectedDate { get; set; }
    public string RejectReason { get; set; }
    public string Comment { get; set; }
    public bool IsAdvisoryRecipient { get; set; }
    public bool IsStandartRecipient { get; set; }
    public bool IsDelegate { get; set; }

    [RelatedClass("IncCorr_IncCorrRecips", "IncCorr", Direction.Backward, false)]
    public IncomingCorrespondence Correspondence { get; set; }

    /// <summary>
    /// A single related response, not an array, unlike the other collections in this model.
    /// </summary>
    [RelatedClass("IncCorrRecip_IncCorrResp", "IncCorrResp")]
    public IncomingCorrespondenceResponse Response { get; set; }

    [RelatedClass("ProjPart_IncCorrRecips", "ProjParticipant", Direction.Backward, false)]
    public ProjectParticipant ProjectParticipant { get; set; }
  }
}
