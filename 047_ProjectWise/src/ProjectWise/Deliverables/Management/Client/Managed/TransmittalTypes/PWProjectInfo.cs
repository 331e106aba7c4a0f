/*
 * Bundles a project's configuration for the client in one object with no behaviour of its own. It
 * covers whether the project is disabled or turned off, and its classification and answer-review
 * requirements. It also holds the external and internal participants, the submittal and
 * transmittal numbering rules, notifications and purposes. The ProjectWise view and location, the
 * attribute templates and incoming storage are here too, as are the portal details, cover letters,
 * current user, scheduling settings, snapshot status and storage settings.
 */
using System;
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWProjectInfo
    {
        public bool IsDisabled;
        public bool IsTurnOff;
        public bool IsClassificationRequired { get; set; }
        public bool IsAnswerReviewRequired { get; set; }
        public PWTrExternalPerson[] ExternalParticipants;
        public PWInternalParticipantPermissions InternalParticipants;
        public NumberingRules SubmittalNumberingRules;
        public NumberingRules TransmittalNumberingRules;
        public NotificationSetting[] Notifications;
        public TransmittalPurpose[] Purposes;
        public string[] AvailableClassifications;
        public int TransmittalsViewId;
        public string TransmittalsViewName; // used in PW plugin to FIND the view specific for this application
        public string ProjectWiseUri;
        public string ProjectWisePath;
        public string ProjectWiseName;
        public Guid LinkedProjectID;
        public bool IsFirstLinkedProject;

        // Added to support setting read-only properties on documents received using network transfer.
        public bool LockSubmittalDocuments;

        public TransmittalPWAttribute[] AttributeSet;
        public PWRFIAttributeTemplate[] RfiQuestionAttributeSet;
        public PWDataStorage IncomingDataStorage;
        public PWPortalProjectInfo PortalInfo;
        public ProjectCoverLetterTemplate[] CoverLetterTemplates;
        public string CurrentUserEmail;
        public string BentleyConnectKey;
        public DxMatrix CurrentDxMatrix;
        /// <summary>
        /// Supplies the default due-day counts; a new PWProjectSchedulingSettings starts with the
        /// values set in that class.
        /// </summary>
        public PWProjectSchedulingSettings SchedulingSettings { get; set; }
        public SnapshotStatus SnapshotStatus;
        public EBStorageSettings[] EbSettings;
    }
}
