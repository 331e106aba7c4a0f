/*
 * Builds the gateway's project description from a portal project and carries its updates back. The
 * long ReadProjectInfo overload fills a PWProjectInfo from project attributes, participants,
 * numbering and notification settings, RFI attribute templates, purposes and scheduling settings.
 * The Project overload unpacks the project and calls it. CollectInternalParticipants merges live
 * participants with the optional sync snapshot through one shared merge state. The rest are small
 * converters, issue-status checks and repository requests, including AssetWise configuration
 * lookups for a project or an RFI.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Gateway.Properties;

using BRIRIBEX.Model.Enum;

using BTSTypes;
using WSGSharp;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public static class ProjectInfoTranslator
    {
        /// <summary>
        /// Passes the project's own fields to the full overload, so both overloads produce the same
        /// result for the same project.
        /// </summary>
        internal static PWProjectInfo ReadProjectInfo(Repository wsgClient, ILogContext logScope, Project wsgProject, string portalUri, string currentUser, Guid pwProjectId, SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null)
        {
            return ReadProjectInfo(wsgClient, logScope, wsgProject.Uri, wsgProject.Name, wsgProject.Id, wsgProject.IsEnabled, wsgProject.ProjectManager, wsgProject.DocumentController, wsgProject.ProjectParticipants, wsgProject.NumberingSettings, wsgProject.NotificationSettings, wsgProject.Attributes, wsgProject.CoverLetterTemplates, wsgProject.CurrentDxMatrix, wsgProject.PackageItemAttributeTemplatesSets, wsgProject.Purposes, wsgProject.Classifications, wsgProject.IsClassificationRequired, portalUri, currentUser, pwProjectId, wsgProject.IsAnswerReviewRequired, wsgProject.SchedulingSettings, snapshot, getEbConfiguration, removedParticipants);
        }

        internal static PWProjectInfo ReadProjectInfo(BTSTypes.Repository wsgClient, ILogContext logScope, string projectBentleyConnectKey, string name, Guid projectId, bool isEnabled, ProjectParticipant manager, ProjectParticipant documentController, ProjectParticipant[] projectParticipants, ProjectNumberingSetting[] numberingSettings, BTSTypes.NotificationSetting[] notificationSettings, ProjectAttribute[] attributes, ProjectCoverLetterTemplate[] coverLetterTemplates, DxMatrix currentDxMatrix, ProjectPackageItemAttributeTemplatesSet[] packageItemAttributeTemplatesSets, ProjectPurpose[] purposes, List<Project.Classification> classifications, bool isClassificationRequired, string portalUri, string currentUser, Guid pwProjectId, bool isAnswerReviewRequired, BTSTypes.Objects.ProjectSchedulingSettings schedulingSettings, SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null)
        {
            // Single inside the numbering rules throws if the settings array has no Transmittal
            // entry or more than one. A null array passes a null template on to NumberingRules. A
            // DxMatrix whose Id is Guid.Empty is stored as null.
            var ret = new PWProjectInfo
            {
                IsTurnOff = !isEnabled,
                InternalParticipants = CollectInternalParticipants(pwProjectId, manager, projectParticipants, snapshot, removedParticipants, currentUser),
                SubmittalNumberingRules = new NumberingRules(numberingSettings?.Single(x => x.Type == ProjectNumberingSettingType.Transmittal).CodePrefixTemplate, 10u),
                TransmittalNumberingRules = new NumberingRules(numberingSettings?.Single(x => x.Type == ProjectNumberingSettingType.Transmittal).CodePrefixTemplate, 10u),
                Notifications = GetNotificationSettings(notificationSettings),
                TransmittalsViewId = PWPackageBase.GetIntProjectAttribute(attributes, "TrViewId", -1),
                TransmittalsViewName = PWPackageBase.GetStringProjectAttribute(attributes, "TrViewName"),
                ProjectWiseUri = PWPackageBase.GetStringProjectAttribute(attributes, "PW_PROJ_URI"),
                ProjectWisePath = PWPackageBase.GetStringProjectAttribute(attributes, "PW_PROJ_PATH"),
                ProjectWiseName = PWPackageBase.GetStringProjectAttribute(attributes, "PW_PROJ_NAME"),
                LinkedProjectID = PWPackageBase.GetGuidProjectAttribute(attributes, "PW_PROJ_ID"),
                LockSubmittalDocuments = PWPackageBase.GetBoolProjectAttribute(attributes, "LockSubmittalDocuments", true),
                BentleyConnectKey = projectBentleyConnectKey,
                IsAnswerReviewRequired = isAnswerReviewRequired,
                IncomingDataStorage = PWDataStorage.GetObject(PWPackageBase.GetStringProjectAttribute(attributes, "PW_PROJ_STORAGE")),
                PortalInfo = new PWPortalProjectInfo
                {
                    DocumentController = documentController?.UserInfo?.Email,
                    Manager = manager?.UserInfo?.Email,
                    Name = name,
                    SettingsUri = CreatePortalSettingsUri(portalUri, projectBentleyConnectKey, projectId),
                },
                CoverLetterTemplates = coverLetterTemplates,
                CurrentDxMatrix = currentDxMatrix?.Id == Guid.Empty ? null : currentDxMatrix,
                SnapshotStatus = SyncSnapshot.GetStatus(snapshot)
            };
            // A project counts as the first linked one when it has no PW_PROJ_ID attribute
            // (Guid.Empty) or that attribute equals pwProjectId. For example, an attribute holding
            // another project's id makes this false.
            ret.IsFirstLinkedProject = ret.LinkedProjectID == Guid.Empty || ret.LinkedProjectID == pwProjectId;
            // The project is disabled either when the portal turns it off or when a different
            // ProjectWise project already claims it, even if it is enabled.
            ret.IsDisabled = !isEnabled || !ret.IsFirstLinkedProject ;
            ret.CurrentUserEmail = currentUser;
            // Collects the RFI question schema. The standard attributes are created first and
            // added below in a fixed order, and the project's own question templates follow them.
            var schema = new List<PWRFIAttributeTemplate>();
           
            var rfiPriorityAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Priority, AttributeDataType.Integer), Resources.Label_RFI_Priority, PWViewColumnDataType.String)
            {
                ValueList = PWRFI.CreatePriorityAttributeValueList(),
                DefaultValue = "2",
                Role = PWRFIAttributeRole.Priority
            };
            // Matches the current user to a participant by email, ignoring case, so a difference
            // in capitalisation still finds the person.
            var foundByUser = ret.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, currentUser, StringComparison.InvariantCultureIgnoreCase));
            var rfiFoundByAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundBy, AttributeDataType.Integer), Resources.Label_RFI_Found_By, PWViewColumnDataType.String)
            {
                // Trim drops the stray space when the name or the surname is empty. If no
                // participant matches, the raw currentUser string becomes the default.
                DefaultValue = foundByUser != null ? $"{foundByUser.Name} {foundByUser.Surname}".Trim() : currentUser
            };
            var rfiDateAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundDate, AttributeDataType.Integer), Resources.Label_RFI_Date_Found, PWViewColumnDataType.DateTime)
            {
                // Takes the local time at read time, with milliseconds, so the default date
                // reflects when the project info was built.
                DefaultValue = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
            };
            var rfiClassificationAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Classification, AttributeDataType.Integer), Resources.Label_RFI_Classification, PWViewColumnDataType.String)
            {
                ValueList = PWRFI.CreateClassificationAttributeValueList(classifications),
                IsRequired = isClassificationRequired
            };
            // Classification goes first in the schema, and only when the value list builder
            // returned a list. With no list, the schema starts with priority.
            if (rfiClassificationAttribute.ValueList != null)
            {
                schema.Add(rfiClassificationAttribute);
            }
            schema.Add(rfiPriorityAttribute);
            schema.Add(rfiFoundByAttribute);
            schema.Add(rfiDateAttribute);
            if (packageItemAttributeTemplatesSets != null)
            {
                // SingleOrDefault throws if the project holds more than one template set of the
                // same type. When no RFI property set exists, AttributeSet keeps its default.
                var rfiSet = packageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.RfiPropertyTemplateSet);
                if (rfiSet != null)
                {
                    ret.AttributeSet = rfiSet.ItemAttributeTemplates.OrderBy(a => a.SequenceNumber)
                        .Select(TransmittalPWAttribute.CreateAttribute).ToArray();
                }
                var rfiQuestionSet = packageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.RfiQuestion);
                if (rfiQuestionSet != null)
                {
                    // Question templates are processed in SequenceNumber order, so the appended
                    // schema entries keep the project's configured order after the four standard
                    // attributes.
                    foreach (var attribute in rfiQuestionSet.ItemAttributeTemplates.OrderBy(a => a.SequenceNumber))
                    {
                        PWRFI.CreatePWRFIAttribute(logScope, schema, attribute);
                    }
                }
            }

            ret.RfiQuestionAttributeSet = schema.ToArray();
            // Calls the repository for AssetWise configuration only when the caller asks for it.
            // Otherwise EbSettings is left unset.
            if (getEbConfiguration)
            {
                var ebStorageSettings = GetEbStorageSettings(wsgClient, logScope, projectBentleyConnectKey, projectId);
                ret.EbSettings = PWRFI.ConvertEbSettings(ebStorageSettings);
            }
            // Purposes are ordered by SequenceNumber. A null array yields an empty Purposes array,
            // never null.
            var wsgPurposes = purposes != null ? purposes.OrderBy(p => p.SequenceNumber) : Enumerable.Empty<ProjectPurpose>();
            var transPurposes = new List<TransmittalPurpose>();
            foreach (var p in wsgPurposes)
            {
                var transPurpose = new TransmittalPurpose()
                {
                    Id = p.Id,
                    Name = p.Name,
                    IsAckRequired = p.IsAcknowledgeRequired,
                    IsResponseRequired = p.IsResponseRequired,
                    EBUri = null,
                    IsConfidential = p.IsConfidential
                };
                var transResponses = new List<TransmittalResponse>();
                // Responses keep the purpose's own order, and their SequenceNumber is copied
                // unchanged. EBUri starts null for both purposes and responses.
                foreach (var response in p.Responses)
                {
                    transResponses.Add(new TransmittalResponse()
                    {
                        Id = response.Id,
                        EBUri = null,
                        Name = response.Name,
                        Type = response.Type.ToPWResponseType(),
                        SequenceNumber = response.SequenceNumber
                    });
                }

                transPurpose.Responses = transResponses.ToArray();
                transPurposes.Add(transPurpose);
            }

            ret.Purposes = transPurposes.ToArray();

            // When classifications are null, AvailableClassifications stays at its default rather
            // than becoming an empty array.
            if (classifications != null)
            {
                ret.AvailableClassifications = classifications.Select(x => x.Value).ToArray();
            }

            ret.IsClassificationRequired = isClassificationRequired;

            // Scheduling settings are copied only when present. The due-day values pass through
            // unchanged.
            if (schedulingSettings != null)
            {
                ret.SchedulingSettings = new PWProjectSchedulingSettings()
                {
                    DefaultTransmittalResponseDueDaysAfterIssue = schedulingSettings.DefaultTransmittalResponseDueDaysAfterIssue,
                    DefaultTransmittalAcknowledgementDueDaysAfterIssue = schedulingSettings.DefaultTransmittalAcknowledgementDueDaysAfterIssue,
                    DefaultRfiResponseDueDaysAfterIssue = schedulingSettings.DefaultRfiResponseDueDaysAfterIssue,
                    DefaultRfiAcknowledgementDueDaysAfterIssue = schedulingSettings.DefaultRfiAcknowledgementDueDaysAfterIssue,
                    IsRfiResponseDueDateResetRequired = schedulingSettings.IsRfiResponseDueDateResetRequired
                };
            }

            return ret;
        }

        internal static PWInternalParticipantPermissions CollectInternalParticipants(Guid projectWiseProjectId, 
            ProjectParticipant manager, ProjectParticipant[] projectParticipants, SyncSnapshot snapshot, 
            ProjectParticipant[] removedParticipants, string currentUserEmail)
        {
            var projectManager = manager?.UserInfo?.Email;
            // One merge state is shared by every conversion below. The ToArray calls run all
            // conversions before CollectRemoved reads that state, so the order of these steps
            // matters.
            var state = new SyncSnapshot.MergedParticipantState();
            var ret = new PWInternalParticipantPermissions
            {
                Users = projectParticipants != null
                    ? projectParticipants.Select(p => SyncSnapshot.Convert(projectWiseProjectId, projectManager, snapshot, p, state, currentUserEmail)).ToArray()
                    : Array.Empty<PWTrInternalPerson>(),
                RemovedUsers = removedParticipants != null
                    ? removedParticipants.Select(p => SyncSnapshot.Convert(projectWiseProjectId, projectManager, snapshot, p, state, null)).ToArray()
                    : Array.Empty<PWTrInternalPerson>(),
                Participants = SyncSnapshot.Exists(snapshot) ? snapshot.Participants.Select(p => SyncSnapshot.ConvertParticipant(p, state)).ToArray() : Array.Empty<PWTrParticipant>(),
                Roles = Array.Empty<PWTrRole>()
            };

            // Without a snapshot nothing is collected, which also ensures snapshot is non-null
            // when CreateRemoved is used below.
            var removedSnapshotParticipantsAndCommunities = SyncSnapshot.Exists(snapshot) ? snapshot.CollectRemoved(state) : Array.Empty<string>();
            if (removedSnapshotParticipantsAndCommunities.Any())
            {
                // Snapshot entries not seen during the merge are appended to Users as removed
                // entries after the live participants.
                ret.Users = ret.Users.Concat(removedSnapshotParticipantsAndCommunities.Select(snapshot.CreateRemoved)).ToArray();
            }

            return ret;
        }

        internal static TransmittalTypes.NotificationSetting[] GetNotificationSettings(BTSTypes.NotificationSetting[] notificationSettings)
        {
            // A null settings array becomes an empty array, so callers can always enumerate the
            // result.
            return notificationSettings != null
                   ? Array.ConvertAll(notificationSettings, GetNotificationSetting)
                   : Array.Empty<Bentley.Deliverables.Gateway.TransmittalTypes.NotificationSetting>();
        }

        internal static TransmittalTypes.NotificationSetting GetNotificationSetting(BTSTypes.NotificationSetting notificationSetting)
        {
            return new TransmittalTypes.NotificationSetting()
            {
                Type = (TransmittalTypes.NotificationType)notificationSetting.Type,
                Subject = notificationSetting.Subject,
                EmailBodyText = notificationSetting.Body,
                Footer = notificationSetting.Footer
            };
        }

        internal static ICollection<EBStorageSettings> GetEbStorageSettings(IRepository wsgClient, ILogContext logScope, string repositoryId, Guid projectId)
        {
            return GetAssetWiseConfigurations(wsgClient, logScope, repositoryId, projectId, AssetWiseConfigurationEntityType.Project);
        }

        private static Uri CreatePortalSettingsUri(string portalUri, string projectBentleyConnectKey, Guid projectId)
        {
            // Returns null when the portal address is blank or not an absolute URI, which leaves
            // SettingsUri unset instead of throwing.
            if (string.IsNullOrWhiteSpace(portalUri) || !Uri.IsWellFormedUriString(portalUri, UriKind.Absolute))
            {
                return null;
            }

            // Resolves the path relative to the base. A base ending in "/portal/" keeps that
            // segment, but one ending in "/portal" loses it.
            return new Uri(new Uri(portalUri), $"{projectBentleyConnectKey}/ProjectSettings/{projectId}");
        }

        /// <summary>
        /// Returns a single rule requiring Subject with a length of 1 to 255 characters.
        /// </summary>
        public static ValidationParameter[] GetValidationParameters()
        {
            return new ValidationParameter[]
            {
                new ValidationParameter
                {
                    Name = "Subject",
                    IsMandatory = true,
                    MinLength = 1,
                    MaxLength = 255
                }
            };
        }

        public static void UpdateProject(
            ILogContext context,
            string repositoryId,
            Repository wsgClient,
            PWProjectInfo oldInfo,
            PWProjectInfo newInfo,
            Project wsgProject,
            bool isSnapshotMissing = false
        )
        {
            // Blocks until the async update completes. Running it through Task.Run keeps
            // continuations off the caller's synchronization context, and failures surface wrapped
            // in an AggregateException.
            Task.Run(()=> UpdateProjectAsync(context,repositoryId,wsgClient,oldInfo,newInfo, wsgProject, isSnapshotMissing)).Wait();
        }
        
        public static async Task UpdateProjectAsync(
            ILogContext context,
            string repositoryId,
            Repository wsgClient,
            PWProjectInfo oldInfo,
            PWProjectInfo newInfo,
            Project wsgProject,
            bool isSnapshotMissing = false
            )
        {
            var updater = new ProjectInfoUpdater(context, repositoryId, wsgClient, oldInfo, newInfo, wsgProject, isSnapshotMissing);
            // The update is keyed by the new info's linked ProjectWise project id.
            await updater.UpdateProjectAsync(newInfo.LinkedProjectID).ConfigureAwait(false);
        }

        public static bool HasNotBeenIssued(IssueStatus issueStatus)
        {
            // Issued, CLOSED and Cancelled count as issued. Every other status, including any
            // value added later, counts as not issued.
            switch (issueStatus)
            {
                case IssueStatus.Issued:
                case IssueStatus.CLOSED:
                case IssueStatus.Cancelled: return false;
                default: return true;
            }
        }

        public static bool HasBeenIssued(IssueStatus issueStatus)
        {
            return !HasNotBeenIssued(issueStatus);
        }

        internal static IGetAllRequestMessage<Project> GetProjectAttributesRequest(IRepository wsgClient,
            string bentleyConnectKey)
        {
            // Requests only attributes, classifications, the classification flag and scheduling
            // settings, for the project whose Uri equals the key.
            return wsgClient.Projects.GetAllRequest(bentleyConnectKey,
                x => new { x.Attributes, x.Classifications, x.IsClassificationRequired, x.SchedulingSettings }, x => x.Uri == bentleyConnectKey);
        }

        internal static ICollection<EBStorageSettings> GetEbStorageSettings(Repository wsgClient, ILogContext logScope,string repositoryId, IncomingRFI package)
        {
            return GetAssetWiseConfigurations(  wsgClient, logScope, repositoryId, package.Id, AssetWiseConfigurationEntityType.IncomingRfi);
        }

        internal static ICollection<EBStorageSettings> GetEbStorageSettings(IRepository wsgClient, ILogContext logScope,string repositoryId, OutgoingRFI package)
        {
            return GetAssetWiseConfigurations(wsgClient, logScope, repositoryId, package.Id, AssetWiseConfigurationEntityType.OutgoingRfi);
        }

        /// <summary>
        /// Logs the call's arguments before the request, then wraps each returned configuration in
        /// EBStorageSettings. The array is materialised so the caller gets a fixed collection.
        /// </summary>
        private static ICollection<EBStorageSettings> GetAssetWiseConfigurations(IRepository wsgClient, ILogContext logScope, string repositoryId, Guid packageId, AssetWiseConfigurationEntityType type)
        {
           logScope.Log("Client.Operations.GetAssetWiseConfigurations ({0}, {1}, {2})", repositoryId, packageId, type);
           return wsgClient.Operations.GetAssetWiseConfigurations(repositoryId, packageId, type).Select(c => new EBStorageSettings(c)).ToArray();
        }
    }
}
