using System;
using System.Collections.Generic;
using BTSTypes;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
  public class PWDraftTransmittal : PWTransmittal
  {
    #region Fields

    private Guid? m_id;
    private readonly string m_subject;
    private string m_comment;
    private string m_classification;
    private readonly PWScheduleEntry m_acknowledgementDueDate;
    private readonly PWScheduleEntry m_responseDueDate;
    private readonly TransmittalPurpose m_purpose;
    private IEnumerable<PWTrRecipient> m_recipients;
    private Guid? m_coverLetterTemplateId;
    private File m_coverLetter;
    private File m_packageFile;
    private readonly PWScheduleEntry m_issueDueDate;
    private PWTransmittalViewData m_viewData;
    private Guid m_dxmRowId;
    private bool m_isDxMatrixChanged;
    private bool m_isNewDxMatrixRowIdentical;
    private readonly int m_forwardedPackagesCount;
    private bool m_isConfidential;
    private bool m_isInternal;
    private PWTrDocument[] m_documents;
    private PWTrFolder[] m_folders;
    
    #endregion Fields

    /// <summary>
    /// Initializes a new instance of the <see cref="T:Bentley.Deliverables.Gateway.TransmittalTypes.PWDraftTransmittal"/> class.
    /// </summary>
    /// <param name="bentleyConnectKey">Bentley Connect Key</param>
    /// <param name="subject"> The transmittal subject.</param>
    /// <param name="purpose">The transmittal purpose.</param>
    /// <param name="issueDueDate">The issue schedule.</param>
    /// <param name="ackDueDate">The acknowledgement schedule.</param>
    /// <param name="responseDueDate">The response schedule.</param>
    /// <param name="forwardedPackageCount">Numbers of packages forwarded</param>
    public PWDraftTransmittal(string bentleyConnectKey, string subject,
      TransmittalPurpose purpose, PWScheduleEntry issueDueDate, PWScheduleEntry ackDueDate,
      PWScheduleEntry responseDueDate, int forwardedPackageCount)
      : base(bentleyConnectKey, null)
    {
      m_purpose = purpose;
      m_issueDueDate = issueDueDate;
      m_acknowledgementDueDate = ackDueDate;
      m_responseDueDate = responseDueDate;
      m_subject = subject;
      m_forwardedPackagesCount = forwardedPackageCount;
    }

    public override Guid? Id => m_id;

    public void SetId(Guid? id)
    {
      m_id = id;
    }
    

    public override string Code => null;

    /// <summary>
    ///   The transmittal subject.
    /// </summary>
    public override string Subject => m_subject;

    /// <summary>
    ///   The transmittal comment.
    /// </summary>
    public override string Comment => m_comment;

    public void SetComment(string comment)
    {
      m_comment = comment;
    }

    /// <summary>
    /// The transmittal classification.
    /// </summary>
    public override string Classification => m_classification;

    public void SetClassification(string classification)
    {
      m_classification = classification;
    }

    /// <summary>
    ///   Indicates the draft state when a work unit has not yet been issued.
    ///   Note: Only applies to Distributions.
    /// </summary>
    public override DraftIssuingStates DraftIssuingState => DraftIssuingStates.None;

    /// <summary>
    /// Indicates the external person in the system that has issued the transmittal.
    /// </summary>
    public override PWTrExternalPerson IssuedBy => null;

    /// <summary>
    ///   When was the package issued.
    /// </summary>
    public override DateTime? IssuedDate => default(DateTime?);

    /// <summary>
    ///   Gets the acknowledgement due date.
    /// </summary>
    public override PWScheduleEntry AcknowledgementDueDate => m_acknowledgementDueDate;

    /// <summary>
    ///   Gets the response due date. Only valid if requested, otherwise will be null.
    /// </summary>
    public override PWScheduleEntry ResponseDueDate => m_responseDueDate;

    /// <summary>
    /// Get the external person assigned as the reviewer.
    /// </summary>
    public override Guid? Reviewer => default(Guid?);

    /// <summary>
    /// A tr review can be created and sent by one of the original recipients
    /// of a transmittal. If true, this external person has that role for this tr review
    /// </summary>
    public override Guid? SenderForReview => default(Guid?);

    /// <summary>
    /// Gets the PWReview Comment in a transmittal review.
    /// </summary>
    public override string ReviewComment => null;

    /// <summary>
    /// Gets the recall reason.
    /// </summary>
    public override string RecallReason => null;

    /// <summary>
    /// The date and time that the transmittal was recalled 
    /// </summary>
    public override DateTime? RecalledDate => default(DateTime?);

    /// <summary>
    /// The person that recalled the Transmittal
    /// </summary>
    public override PWTrExternalPerson RecalledBy => null;

    /// <summary>
    /// Gets the reject reason.
    /// </summary>
    public override string RejectReason => null;


    /// <summary>
    /// The date and time that the transmittal was rejected 
    /// </summary>
    public override DateTime? RejectedDate => default(DateTime?);

    /// <summary>
    /// The person that rejected the Transmittal
    /// </summary>
    public override PWTrExternalPerson RejectedBy => null;

    /// <summary>
    ///   Other Packages that are related to this transmittal
    /// </summary>
    public override IEnumerable<PWRelatedVersion> RelatedVersions => null;

    public override TransmittalStatuses TransmittalStatus => TransmittalStatuses.Draft;

    /// <summary>
    /// The transmittal purpose.
    /// </summary>
    public override TransmittalPurpose Purpose => m_purpose;

    public override IEnumerable<PWTrRecipient> Recipients => m_recipients;

    public void SetRecipients(IEnumerable<PWTrRecipient> recipients)
    {
      m_recipients = recipients;
    }

    /// <summary>
    /// the selected template id to apply to the cover letter template for the transmittal
    /// </summary>
    public override Guid? CoverLetterTemplateId => m_coverLetterTemplateId;

    public void SetCoverLetterTemplateId(Guid? id)
    {
      m_coverLetterTemplateId = id;
    }

    /// <summary>
    /// Gets the cover letter cloud file.
    /// </summary>
    public override File CoverLetter => m_coverLetter;

    public void SetCoverLetter(File file)
    {
      m_coverLetter = file;
    }

    /// <summary>
    /// Gets the file package that might not identical to the uploaded one in DD due to encryption etc.
    /// </summary>
    public override File PackageFile => m_packageFile;

    public void SetPackageFile(File file)
    {
      m_packageFile = file;
    }

    /// <summary>
    /// Get the external person who created the Transmittal
    /// </summary>
    public override PWTrExternalPerson CreatedBy => null;

    /// <summary>
    /// Gets the transmittal creation date.
    /// </summary>
    public override DateTime CreatedDate => DateTime.MinValue;

    /// <summary>
    /// Get the external person who last modified the Transmittal
    /// </summary>
    public override PWTrExternalPerson LastModifiedBy => null;

    /// <summary>
    /// Gets the transmittal's last modification date.
    /// </summary>
    public override DateTime LastModifiedDate => DateTime.MinValue;

    /// <summary>
    /// Gets the issue due date.
    /// </summary>
    public override PWScheduleEntry IssueDueDate => m_issueDueDate;

    /// <summary>
    /// Gets the responses belonging to this package.
    /// </summary>
    public override IEnumerable<PWDocResponse> Responses => null;

    public override PWTransmittalViewData ViewData => m_viewData;

    public void SetViewData(PWTransmittalViewData viewData)
    {
      m_viewData = viewData;
    }

    /// <summary>
    /// Gets the DX Matrix file name
    /// </summary>
    public override string DxmFileName => null;

    /// <summary>
    /// Gets the Dx Matrix Row Id
    /// </summary>
    public override Guid DxmRowId => m_dxmRowId;

    public void SetDxmRowId(Guid id)
    {
      m_dxmRowId = id;
    }

    /// <summary>
    /// Gets the name of the Dx Matrix Row that belonged to the Package by it's Id
    /// </summary>
    public override string NotValidDxMatrixRowName => null;

    /// <summary>
    /// Gets a value indicating whether this instance is Dx Matrix changed
    /// </summary>
    public override bool IsDxMatrixChanged => m_isDxMatrixChanged;

    public void SetIsDxMatrixChanged(bool changed)
    {
      m_isDxMatrixChanged = changed;
    }

    /// <summary>
    /// Gets a value indicating whether this instance has a new valid Dx Matrix Row 
    /// </summary>
    public override bool IsNewDxMatrixRowIdentical => m_isNewDxMatrixRowIdentical;

    public void SetIsNewDxMatrixRowIdentical(bool identical)
    {
      m_isNewDxMatrixRowIdentical = identical;
    }

    public override int ForwardedPackagesCount => m_forwardedPackagesCount;

    /// <summary>
    /// Related distribution Id
    /// </summary>
    public override Guid? RelatedPackageId => default(Guid?);

    public override bool IsConfidential => m_isConfidential;

    public void SetIsConfidential(bool confidential)
    {
      m_isConfidential = confidential;
    }

    public override bool IsInternal => m_isInternal;

    public void SetIsInternal(bool isInternal)
    {
      m_isInternal = isInternal;
    }

    /// <summary>
    ///   Folder Id where the transmittal was last imported from.
    /// </summary>
    public override Guid? LastImportLocation => default(Guid?);

    public override int PackageVersion => 0;

    /// <summary>
    /// Gets the version code of PW Transmittal (if such exists).
    /// </summary>
    public override string VersionCode => null;

    #region Documents

    /// <summary>
    /// Gets the folders of the package.
    /// </summary>
    public override PWTrFolder[] GetPackageFolders()
    {
      return m_folders;
    }

    public void SetFolders(PWTrFolder[] folders)
    {
      m_folders = folders;
    }

    /// <summary>
    /// Gets all the documents of the package.
    /// </summary>
    public override PWTrDocument[] GetPackageDocuments()
    {
      return m_documents;
    }

    public void SetDocuments(PWTrDocument[] documents)
    {
      m_documents = documents;
    }
    
    #endregion

  }
}
