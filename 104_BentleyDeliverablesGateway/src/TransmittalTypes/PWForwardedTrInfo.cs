/*
 * Summarises an OutgoingPackage as a PWForwardedTrInfo. Scalar fields are copied, while the
 * acknowledgement and response counters are computed over active recipient links, meaning those
 * that are neither deleted, rejected nor cancelled. Rejected links and deleted-or-cancelled links
 * are counted separately over all recipients. The status comes from the shared
 * PWTransmittal.GetTrStatus rule, and the enumerable overload maps each package in order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
  public class PWForwardedTrInfo
  {
    public Guid? Id;
    public string BentleyConnectKey;
    public string Subject;
    public DateTime? AcknowledgeDueDate;
    public int AcknowledgeDueReminderDaysCount;
    public DateTime? ResponseDueDate;
    public int ResponseDueReminderDaysCount;
    public DateTime? IssuedDate;
    public PWTrExternalPerson IssuedBy;
    public IssueStatus IssueStatus;
    public string PurposeName;
    public ReviewState ReviewState;
    public int AcknowledgmentsExpected;
    public int AcknowledgmentsReceived;
    public int ResponsesExpected;
    public int ResponsesReceived;
    public TransmittalStatuses TransmittalStatus;
    public int RejectedRecipientLinks;
    public int DeletedRecipientLinks;
    public ICollection<PWForwardedResponsesConsolidationInfo> ForwardedResponsesConsolidationInfos;
    public string Code;
    public bool IsResponseRequired;
    public bool AnyResponseAvailable;
    public bool IsConfidential;

    /// <summary>
    /// Sets only the key and subject; the other fields keep their defaults until From fills them.
    /// </summary>
    public PWForwardedTrInfo(string bcKey, string subject)
    {
      BentleyConnectKey = bcKey;
      Subject = subject;
    }

    internal static PWForwardedTrInfo From(string bcKey, OutgoingPackage package)
    {
      // Each predicate holds only when the link or invite exists and matches. A recipient with no
      // ProjectLink or invite therefore stays active.
      Predicate<OutgoingPackageRecipient> isDeleted = pr => pr.ProjectLink?.IsEnabled == false;
      Predicate<OutgoingPackageRecipient> isRejected = pr => pr.ProjectLinkInvite?.Resolution == ProjectLinkInviteResolution.Rejected;
      Predicate<OutgoingPackageRecipient> isCancelled =  pr => pr.ProjectLinkInvite?.Resolution == ProjectLinkInviteResolution.Cancelled;

      // This query is deferred, so it is re-evaluated by each Count and Any below rather than
      // built once.
      var activeRecipientLinks = package.PackageRecipients.Where(pr => !isDeleted(pr) && !isRejected(pr) && !isCancelled(pr));

      // Every counter also skips recipients that have a RejectedDate. For example, an active
      // recipient who acknowledged and later rejected adds to neither AcknowledgmentsExpected nor
      // AcknowledgmentsReceived. DeletedRecipientLinks counts cancelled invitations together with
      // disabled links, and the reminder day counts default to 0 when unset.
      return new PWForwardedTrInfo(bcKey, package.Name)
           {
             Id = package.Id,
             AcknowledgeDueDate = package.AcknowledgeDueDate,
             ResponseDueDate = package.ResponseDueDate,
             IssuedDate = package.IssuedDate,
             IssueStatus = package.IssueStatus,
             PurposeName = package.PurposeName,
             ReviewState = package.ReviewState,
             AcknowledgmentsExpected = activeRecipientLinks.Count(pr => pr.IsAcknowledgeRequired && !pr.RejectedDate.HasValue),
             AcknowledgmentsReceived = activeRecipientLinks.Count(pr => pr.AcknowledgedDate.HasValue && !pr.RejectedDate.HasValue),
             ResponsesExpected = activeRecipientLinks.Count(pr => pr.IsResponseRequired && !pr.RejectedDate.HasValue),
             ResponsesReceived = activeRecipientLinks.Count(pr => pr.RespondedDate.HasValue && !pr.RejectedDate.HasValue),
             AnyResponseAvailable = activeRecipientLinks.Any(pr => pr.Responses.Any(res => res.ResponseType.Type != BRIRIBEX.Model.Enum.ResponseType.NoResponseRequired)),
             ResponseDueReminderDaysCount = package.ResponseDueReminderDaysCount.GetValueOrDefault(),
             AcknowledgeDueReminderDaysCount = package.AcknowledgeDueReminderDaysCount.GetValueOrDefault(),
             TransmittalStatus = GetTrStatus(package),
             RejectedRecipientLinks = package.PackageRecipients.Count(rec => isRejected(rec)),
             DeletedRecipientLinks = package.PackageRecipients.Count(rec => isDeleted(rec) || isCancelled(rec)),
             ForwardedResponsesConsolidationInfos = PWForwardedResponsesConsolidationInfo.From(package.ForwardedResponsesConsolidationInfos),
             Code = package.Code,
             IsResponseRequired = package.IsResponseRequired,
             IsConfidential = package.IsConfidential,
             IssuedBy = PWTrExternalPerson.Create(package.IssuedBy, true)
           };
    }

    /// <summary>
    /// The results are materialised into a list, so the packages are enumerated once, here.
    /// </summary>
    public static IEnumerable<PWForwardedTrInfo> From(string bcKey, IEnumerable<OutgoingPackage> packages)
    {
      var result = new List<PWForwardedTrInfo>();
      foreach (var package in packages)
      {
        result.Add(From(bcKey, package));
      }
      return result;
    }

    /// <summary>
    /// The recipient rejection check is passed as a lambda rather than as a computed value.
    /// </summary>
    private static TransmittalStatuses GetTrStatus(OutgoingPackage tr)
    {
      return PWTransmittal.GetTrStatus(tr.IssuedDate, tr.IssueStatus, tr.RecalledDate, () => tr.PackageRecipients.Any(x => x.RejectedDate.HasValue));
    }
  }
}
