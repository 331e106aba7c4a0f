/*
 * Copies the date and id of each CopiedResponse into a new PWCopiedResponse, keeping the input
 * order.
 */
using System;
using System.Collections.Generic;
using BTSTypes;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
  public class PWCopiedResponse
  {
    public DateTime CopiedDate;
    public Guid Id;

    /// <summary>
    /// An empty input gives an empty list, and a null collection throws when it is enumerated.
    /// </summary>
    public static ICollection<PWCopiedResponse> From(ICollection<CopiedResponse> copiedResponses)
    {
      var result = new List<PWCopiedResponse>();
      foreach (var response in copiedResponses)
      {
        var pwCopiedResponse = new PWCopiedResponse()
        {
          CopiedDate = response.CopiedDate,
          Id = response.Id
        };

        result.Add(pwCopiedResponse);
      }
      return result;
    }
  }
}
