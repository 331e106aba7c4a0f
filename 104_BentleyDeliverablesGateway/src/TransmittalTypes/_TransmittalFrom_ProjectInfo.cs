/*
 * Plain data holders for project-level settings: portal details, the main project configuration,
 * value-list entries, package field templates and scheduling defaults. Most of them are
 * public-field bags with no behaviour. PackageFieldTemplate is the exception: it keeps its
 * template id and sequence number private and exposes them only through Has/Get pairs that throw
 * when the value is unusable.
 */
using System;
using System.Collections.Generic;
using BTSTypes;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWPortalProjectInfo
    {
        public string Name;
        public string Manager;
        public string DocumentController;
        public Uri SettingsUri;
    }

    public class PWProjectInfo
    {
        public bool IsDisabled;
        public bool IsTurnOff;

        public PWTrExternalPerson[] ExternalParticipants;
        public PWInternalParticipantPermissions InternalParticipants;

        public bool IsClassificationRequired { get; set; }

        public PWProjectSchedulingSettings SchedulingSettings { get; set; }

        public NumberingRules SubmittalNumberingRules;
        public NumberingRules TransmittalNumberingRules;

        public NotificationSetting[] Notifications;

        public TransmittalPurpose[] Purposes;

        public string[] AvailableClassifications;

        public int TransmittalsViewId;
        public string TransmittalsViewName;

        public string ProjectWiseUri;
        public string ProjectWisePath;
        public string ProjectWiseName;

        public Guid LinkedProjectID;
        public bool IsFirstLinkedProject;

        public bool LockSubmittalDocuments;
        public bool IsAnswerReviewRequired { get; set; }

        public TransmittalPWAttribute[] AttributeSet;
        public PWRFIAttributeTemplate[] RfiQuestionAttributeSet;
        public PWDataStorage IncomingDataStorage;

        public PWPortalProjectInfo PortalInfo;

        public ProjectCoverLetterTemplate[] CoverLetterTemplates;

        public string CurrentUserEmail;
        public string BentleyConnectKey;

        public DxMatrix CurrentDxMatrix;
        public SnapshotStatus SnapshotStatus;
        public EBStorageSettings[] EbSettings;
    }

    public class ValueListEntry
    {
        public string Value;
        public string Description;
        public string Uri;
    }
    /// <summary>
    /// Extends the plain value-list entry with identifier, code and display fields.
    /// </summary>
    public class EBValueListEntry : ValueListEntry
    {
        public string Id;
        public string Code;
        public string DisplayValue;
    }

    public class PackageFieldTemplate
    {
        /// <summary>
        /// Both values are nullable; callers should check HasTemplateId or HasSequenceNumber before
        /// calling the matching getter.
        /// </summary>
        private readonly Guid? m_templateId;
        private readonly int? m_sequenceNumber;
        public string Name;

        /// <summary>
        /// Use a constructor that takes parameters to make clear, unmistakable statement 
        /// that templateId should *not* be null, and sequenceNumber cannot be negative
        /// </summary>
        public PackageFieldTemplate(Guid? templateId, int? sequenceNumber = null)
        {
            m_templateId = templateId;
            m_sequenceNumber = sequenceNumber;
        }

        public bool HasTemplateId()
        {
            return m_templateId.HasValue;
        }

        public Guid GetTemplateId()
        {
            // GetTemplateId throws ArgumentException when no template id was supplied.
            if (!m_templateId.HasValue)
            {
                throw new ArgumentException("TemplateId cannot be null");
            }

            return m_templateId.Value;
        }

        public bool HasSequenceNumber()
        {
            // A sequence number counts as present only when it is non-null and at least 0, so -1
            // gives false, while 0 and 5 give true.
            return m_sequenceNumber != null && m_sequenceNumber >= 0;
        }

        public int GetSequenceNumber()
        {
            // GetSequenceNumber reuses the same test, so a negative or missing number throws
            // ArgumentException instead of being returned.
            if (!HasSequenceNumber())
            {
                throw new ArgumentException("SequenceNumber is not valid");
            }

            return m_sequenceNumber.Value;
        }

        public PWViewColumnDataType DataType;
        public bool IsRequired;
        public IList<ValueListEntry> ValueList;
    }

    public class PWProjectSchedulingSettings
    {
        /// <summary>
        /// Default due periods in days after issue: transmittals get 2 for acknowledgement and 14
        /// for response, and RFIs get 2 and 7.
        /// </summary>
        public int DefaultTransmittalAcknowledgementDueDaysAfterIssue = 2;
        public int DefaultTransmittalResponseDueDaysAfterIssue = 14;

        public int DefaultRfiAcknowledgementDueDaysAfterIssue = 2;
        public int DefaultRfiResponseDueDaysAfterIssue = 7;

        public bool IsRfiResponseDueDateResetRequired;
    }
}
