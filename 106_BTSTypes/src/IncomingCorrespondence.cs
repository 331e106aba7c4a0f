/*
 * Incoming correspondence package with due dates, issue and recall details, and links to its
 * project, recipients, files and response property templates.
 */
using BTSTypes.Objects;
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
  public class IncomingCorrespondence : Package
  {
    public string SubtypeName { get; set; }
    /// <summary>
    /// The due-date and reminder-count pairs for acknowledgement and response are each nullable on
    /// their own.
    /// </summary>
    public int PackageVersion { get; set; }
    public bool IsArchived { get; set; }

    public DateTime? AcknowledgeDueDate { get; set; }
    public int? AcknowledgeDueReminderDaysCount { get; set; }

    public DateTime? ResponseDueDate { get; set; }
    public int? ResponseDueReminderDaysCount { get; set; }

    public TemplatableProperty[] TemplatableProperties { get; set; }
    public Guid OutgoingPackageRelatedPackageId { get; set; }
    public DateTime IssuedDate { get; set; }
    public UserInfo IssuedByInfo { get; set; }
    public DateTime? RecalledDate { get; set; }
    public string RecallReason { get; set; }
    public UserInfo RecalledByInfo { get; set; }

    [RelatedClass("Proj_IncCorrs", "Proj", Direction.Backward, false)]
    public Project Project { get; set; }

    /// <summary>
    /// Recipients and ResponsePropertyTemplates use the two-argument attribute form; Project and
    /// Files give direction and flag explicitly.
    /// </summary>
    [RelatedClass("IncCorr_IncCorrRecips", "IncCorrRecip")]
    public IncomingCorrespondenceRecipient[] Recipients { get; set; }

    [RelatedClass("IncCorr_IncCorrFls", "IncCorrFl", Direction.Forward, false)]
    public IncomingCorrespondenceFile[] Files { get; set; }

    [RelatedClass("IncCorr_PropTmpls", "PckgItemAttrTmpl")]
    public OutgoingPackageItemAttributeTemplate[] ResponsePropertyTemplates { get; set; }
  }
}
