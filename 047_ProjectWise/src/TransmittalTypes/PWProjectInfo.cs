/*
 * Carries a project's settings as plain fields with no behavior: state flags, external
 * participants, internal permissions, and numbering rules for submittals and transmittals. It also
 * holds notification and purpose lists, classifications, view and ProjectWise location details,
 * the linked project, the attribute set, storage, portal info, cover letter templates, the current
 * user, the matrix and the snapshot status.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace TransmittalTypes
{
    public class PWProjectInfo
    {
        public bool IsDisabled;
        public bool IsTurnOff;
        public PWTrExternalProjectParticipant[] ExternalParticipants;
        public PWInternalParticipantPermissions InternalParticipants;
        public NumberingRules SubmittalNumberingRules;
        public NumberingRules TransmittalNumberingRules;
        public NotificationSetting[] notifications;
        public TransmittalPurpose[] purposes;
        public string[] AvailableClassifications;
        public int trViewId;
        public string trViewName;
        public string ProjectWiseUri;
        public string ProjectWisePath;
        public string ProjectWiseName;
        public Guid LinkedProjectID;
        public bool IsFirstLinkedProject;
        public TransmittalPWAttribute[] AttributeSet;
        public PWDataStorage incDataStorage;
        public PWPortalProjectInfo portalInfo;
        public ProjectCoverLetterTemplate[] CoverLetterTemplates;
        public string CurrentUserEmail;
        public string BentleyConnectKey;
        public DxMatrix CurrentDxMatrix;
        public SnapshotStatus SnapshotStatus;
    }
}
