/*
 * Converts each ForwardedResponsesConsolidationInfo into a PWForwardedResponsesConsolidationInfo.
 * It copies the auto-consolidate flag and the participant id, and it converts the copied responses
 * through PWCopiedResponse.From.
 */
using System;
using System.Collections.Generic;
using BTSTypes;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
  public class PWForwardedResponsesConsolidationInfo
  {
    public ICollection<PWCopiedResponse> CopiedResponses;
    public bool IsAutoConsolidateEnabled;
    public Guid ProjectParticipantId;

    /// <summary>
    /// The output keeps the input order, with one entry for each item.
    /// </summary>
    public static ICollection<PWForwardedResponsesConsolidationInfo> From(ICollection<ForwardedResponsesConsolidationInfo> consolidationInfos)
    {
      var result = new List<PWForwardedResponsesConsolidationInfo>();

      foreach (var consolidationInfo in consolidationInfos)
      {
        // If any item has a null CopiedResponses, PWCopiedResponse.From throws and the whole
        // conversion fails.
        var pwConsolidationInfo = new PWForwardedResponsesConsolidationInfo()
        {
          IsAutoConsolidateEnabled = consolidationInfo.IsAutoConsolidateEnabled,
          ProjectParticipantId = consolidationInfo.ProjectParticipantId,
          CopiedResponses = PWCopiedResponse.From(consolidationInfo.CopiedResponses)
        };

        result.Add(pwConsolidationInfo);
      }

      return result;
    }
  }
}
