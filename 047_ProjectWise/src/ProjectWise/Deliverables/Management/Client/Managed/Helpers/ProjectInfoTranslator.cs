/*
 * Turns a project record read from the repository into the client-side PWProjectInfo model.
 * ReadProjectInfo builds that model from the project's fields and attributes, its notification and
 * scheduling settings, its purposes and classifications, and a list of RFI attribute templates.
 * Participants are merged with an optional SyncSnapshot through CollectInternalParticipants, which
 * shares one merge state across every conversion. Updates are handed to ProjectInfoUpdater, either
 * awaited or blocked on. Small helpers classify issue statuses, build a project attribute query
 * and fetch AssetWise configurations for a project or an RFI package.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes;
using ProjectWise.Deliverables.Management.Client.Helpers;
using ProjectWise.Deliverables.Management.Client.Histories;
using ProjectWise.Deliverables.Management.Client.Managed.BackwardCompatibility;
using ProjectWise.Deliverables.Management.Client.Managed.CopyTransmittalLogic;
using ProjectWise.Deliverables.Management.Client.Managed.Extensions;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Validation;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using WSGSharp;
using PWProjectInfo = ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWProjectInfo;
using NotificationSetting = ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.NotificationSetting;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Stateless helpers; every method works only from its arguments and the repository client
    /// passed in.
    /// </summary>
    public static class ProjectInfoTranslator
    {
        /// <summary>
        /// Unpacks the project's properties into the detailed overload, using the project's Uri as
        /// the connect key passed on to it.
        /// </summary>
        internal static PWProjectInfo ReadProjectInfo(Repository wsgClient, ILogContext logScope, Project wsgProject, string portalUri, string currentUser, Guid pwProjectId,
            SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null) {
            return ReadProjectInfo(wsgClient, logScope, wsgProject.Uri, wsgProject.Name, wsgProject.Id, wsgProject.IsEnabled, wsgProject.ProjectManager,
                wsgProject.DocumentController, wsgProject.ProjectParticipants, wsgProject.NumberingSettings, wsgProject.NotificationSettings,
                wsgProject.Attributes, wsgProject.CoverLetterTemplates, wsgProject.CurrentDxMatrix, wsgProject.PackageItemAttributeTemplatesSets,
                wsgProject.Purposes, wsgProject.Classifications, wsgProject.IsClassificationRequired, portalUri, currentUser, pwProjectId,
                wsgProject.IsAnswerReviewRequired, wsgProject.SchedulingSettings, snapshot, getEbConfiguration, removedParticipants);
        }

        /// <summary>
        /// When numberingSettings is not null, each Single call requires exactly one Transmittal
        /// entry and exactly one Distribution entry; a missing or repeated entry throws. A null
        /// array gives both rule sets a null prefix template.
        /// </summary>
        internal static PWProjectInfo ReadProjectInfo(Repository wsgClient, ILogContext logScope, string projectBentleyConnectKey, string name, Guid projectId,
            bool isEnabled, ProjectParticipant manager, ProjectParticipant documentController, ProjectParticipant[] projectParticipants,
            ProjectNumberingSetting[] numberingSettings, BTSTypes.NotificationSetting[] notificationSettings, ProjectAttribute[] attributes,
            ProjectCoverLetterTemplate[] coverLetterTemplates, DxMatrix currentDxMatrix, ProjectPackageItemAttributeTemplatesSet[] packageItemAttributeTemplatesSets,
            ProjectPurpose[] purposes, List<Project.Classification> classifications, bool isClassificationRequired, string portalUri, string currentUser, Guid pwProjectId,
            bool isAnswerReviewRequired, BTSTypes.Objects.ProjectSchedulingSettings schedulingSettings,
            SyncSnapshot snapshot = null, bool getEbConfiguration = false, ProjectParticipant[] removedParticipants = null) {
            // Attribute lookups use fallbacks: TrViewId becomes -1 and LockSubmittalDocuments
            // becomes true when the attribute cannot be read. Manager and document controller
            // emails are null when the participant or its UserInfo is null.
            var pwInfo = new PWProjectInfo() {
                IsTurnOff = !isEnabled,
                InternalParticipants = CollectInternalParticipants(manager, projectParticipants, snapshot, removedParticipants, currentUser),
                SubmittalNumberingRules = new NumberingRules(numberingSettings == null ? null : numberingSettings.Single(x => x.Type == ProjectNumberingSettingType.Transmittal).CodePrefixTemplate),
                TransmittalNumberingRules = new NumberingRules(numberingSettings == null ? null : numberingSettings.Single(x => x.Type == ProjectNumberingSettingType.Distribution).CodePrefixTemplate),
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
                PortalInfo = new PWPortalProjectInfo() {
                    DocumentController = documentController == null || documentController.UserInfo == null ? null : documentController.UserInfo.Email,
                    Manager = manager == null || manager.UserInfo == null ? null : manager.UserInfo.Email,
                    Name = name,
                    SettingsUri = CreatePortalSettingsUri(portalUri, projectBentleyConnectKey, projectId)
                },
                CoverLetterTemplates = coverLetterTemplates,
                CurrentDxMatrix = currentDxMatrix == null || currentDxMatrix.Id ==  Guid.Empty ? null : currentDxMatrix,
                SnapshotStatus = SyncSnapshot.GetStatus(snapshot)
            };

            // With no stored PW_PROJ_ID (Guid.Empty), or one equal to pwProjectId, this is the
            // first linked project; any other id marks the project as disabled, even when it is
            // enabled.
            pwInfo.IsFirstLinkedProject = pwInfo.LinkedProjectID == Guid.Empty || pwInfo.LinkedProjectID == pwProjectId;
            pwInfo.IsDisabled = !isEnabled || !pwInfo.IsFirstLinkedProject;
            pwInfo.CurrentUserEmail = currentUser;

            var attributeTemplates = new List<PWRFIAttributeTemplate>();
            // The priority template gets a fixed value list and defaults to Medium, stored as the
            // enum's integer value in text form.
            var priorityAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)RFIQuestionAttribute.Priority, AttributeDataType.String),
                Properties.Resources.Label_RFI_Priority, PWViewColumnDataType.String) {
                    ValueList = PWRFI.CreatePriorityAttributeValueList(),
                    DefaultValue = ((int)Enums.MarkupPriority.Medium).ToString(),
                    Role = PWRFIAttributeRole.Priority
                };
            var foundByAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)RFIQuestionAttribute.FoundBy, AttributeDataType.String),
                Properties.Resources.Label_RFI_Found_By, PWViewColumnDataType.String);
            // The current user's email is matched without regard to case against the merged
            // participants, so the found-by default can show a display name.
            var foundByUser = pwInfo.InternalParticipants.Users
                .FirstOrDefault(u => u.Email.Equals(currentUser, StringComparison.InvariantCultureIgnoreCase));
            // For Name "Ann" and an empty Surname, the concatenation "Ann " is trimmed to "Ann".
            // If no participant matches, the raw current-user string is used instead.
            foundByAttribute.DefaultValue = foundByUser != null ? string.Concat(foundByUser.Name, " ", foundByUser.Surname).Trim() : currentUser;
            var foundDateAttribtue = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)RFIQuestionAttribute.FoundDate, AttributeDataType.String),
                Properties.Resources.Label_RFI_Date_Found, PWViewColumnDataType.DateTime) {
                    // The found date defaults to local time when the info is read, not when an RFI
                    // is created, written with millisecond precision.
                    DefaultValue = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
                };

            var classificationAttribute = new PWRFIAttributeTemplate(PWRFI.CreateRfiAttributeId((int)RFIQuestionAttribute.Classification, AttributeDataType.String),
                Properties.Resources.Label_RFI_Classification, PWViewColumnDataType.String) {
                ValueList = PWRFI.CreateClassificationAttributeValueList(classifications),
                IsRequired = isClassificationRequired
            };
            // Classification is listed only when a value list could be built. It comes first,
            // followed by priority, found by, found date and any template attributes.
            if (classificationAttribute.ValueList != null) {
                attributeTemplates.Add(classificationAttribute);
            }
            attributeTemplates.Add(priorityAttribute);
            attributeTemplates.Add(foundByAttribute);
            attributeTemplates.Add(foundDateAttribtue);

            if (packageItemAttributeTemplatesSets != null) {
                // SingleOrDefault throws if more than one set of this type exists. If none exists,
                // AttributeSet keeps its default value.
                var rfiSet = packageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.RFIQuestionAttributes);
                if (rfiSet != null) {
                    pwInfo.AttributeSet = rfiSet.ItemAttributeTemplates
                        .OrderBy(a => a.SequenceNumber)
                        .Select(TransmittalPWAttribute.CreateAttribute).ToArray();
                }

                // Template items are visited in SequenceNumber order. Each call receives the
                // shared attributeTemplates list together with the log scope.
                var rfiTemplateSet = packageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.RFIQuestionTemplate);
                if (rfiTemplateSet != null) {
                    foreach (var itemTemplate in rfiTemplateSet.ItemAttributeTemplates.OrderBy(a => a.SequenceNumber)) {
                        PWRFI.CreatePWRFIAttribute(logScope, attributeTemplates, itemTemplate);
                    }
                }
            }

            // The array is taken after the template loop, so it holds everything in the list at
            // that point.
            pwInfo.RfiQuestionAttributeSet = attributeTemplates.ToArray();

            // EB settings cost an extra server call and are loaded only when the caller asks for
            // them.
            if (getEbConfiguration) {
                pwInfo.EbSettings = PWRFI.ConvertEbSettings(GetEbStorageSettings(wsgClient, logScope, projectBentleyConnectKey, projectId));
            }

            // A null purposes array gives an empty Purposes result. Otherwise purposes are sorted
            // by SequenceNumber before conversion.
            IEnumerable<ProjectPurpose> sortedPurposes = purposes == null ? new ProjectPurpose[0] : purposes.OrderBy(p => p.SequenceNumber).AsEnumerable();
            var ptPurposes = new List<TransmittalPurpose>();
            foreach (var bPurpose in sortedPurposes) {
                var ptPurpose = new TransmittalPurpose() {
                    Id = bPurpose.Id,
                    Name = bPurpose.Name,
                    IsAckRequired = bPurpose.IsAcknowledgeRequired,
                    IsResponseRequired = bPurpose.IsResponseRequired,
                    EBUri = null,
                    IsConfidential = bPurpose.IsConfidential
                };

                // Responses keep the order in which the server returns them; their SequenceNumber
                // is copied but not used to sort them here.
                var ptResponses = new List<TransmittalResponse>();
                foreach (var bPurposeResponse in bPurpose.Responses) {
                    ptResponses.Add(new TransmittalResponse() {
                        Id = bPurposeResponse.Id,
                        EBUri = null,
                        Name = bPurposeResponse.Name,
                        Type = bPurposeResponse.Type.ToPWResponseType(),
                        SequenceNumber = bPurposeResponse.SequenceNumber
                    });
                }
                ptPurpose.Responses = ptResponses.ToArray();
                ptPurposes.Add(ptPurpose);
            }
            pwInfo.Purposes = ptPurposes.ToArray();

            // A null classifications list leaves AvailableClassifications unset, while
            // IsClassificationRequired is copied either way.
            if (classifications != null) {
                pwInfo.AvailableClassifications = classifications.Select(x => x.Value).ToArray();
            }
            pwInfo.IsClassificationRequired = isClassificationRequired;

            // Without scheduling settings, pwInfo.SchedulingSettings keeps its default and no
            // due-day values are copied.
            if (schedulingSettings != null) {
                pwInfo.SchedulingSettings = new PWProjectSchedulingSettings {
                    DefaultTransmittalResponseDueDaysAfterIssue = schedulingSettings.DefaultTransmittalResponseDueDaysAfterIssue,
                    DefaultTransmittalAcknowledgementDueDaysAfterIssue = schedulingSettings.DefaultTransmittalAcknowledgementDueDaysAfterIssue,
                    DefaultRfiResponseDueDaysAfterIssue = schedulingSettings.DefaultRfiResponseDueDaysAfterIssue,
                    DefaultRfiAcknowledgementDueDaysAfterIssue = schedulingSettings.DefaultRfiAcknowledgementDueDaysAfterIssue,
                    IsRfiResponseDueDateResetRequired = schedulingSettings.IsRfiResponseDueDateResetRequired
                };
            }

            return pwInfo;
        }

        /// <summary>
        /// One MergedParticipantState instance is passed through every conversion below. Active
        /// users, then removed users, then snapshot participants are converted in that order, and
        /// CollectRemoved reads the state last, so changing this order can change the merge result.
        /// </summary>
        internal static PWInternalParticipantPermissions CollectInternalParticipants(ProjectParticipant manager, ProjectParticipant[] projectParticipants, SyncSnapshot snapshot,
            ProjectParticipant[] removedParticipants, string currentUserEmail) {
            // The manager's email is worked out once and passed to every conversion. It is null
            // when there is no manager or no UserInfo.
            string projectManager = manager == null || manager.UserInfo == null ? null : manager.UserInfo.Email;

            var state = new SyncSnapshot.MergedParticipantState();
            // Null participant arrays become empty arrays, and the snapshot participants are empty
            // when no snapshot exists. Only active users receive currentUserEmail, and Roles
            // always starts empty.
            var result = new PWInternalParticipantPermissions() {
                Users = projectParticipants == null ? new PWTrInternalPerson[0] :
                    projectParticipants.Select(p => SyncSnapshot.Convert(projectManager, snapshot, p, state, currentUserEmail)).ToArray(),
                RemovedUsers = removedParticipants == null ? new PWTrInternalPerson[0] :
                    removedParticipants.Select(p => SyncSnapshot.Convert(projectManager, snapshot, p, state)).ToArray(),
                Participants = !SyncSnapshot.Exists(snapshot) ? new PWTrParticipant[0] : snapshot.Participants.Select(p => SyncSnapshot.ConvertParticipant(p, state)).ToArray(),
                Roles = new PWTrRole[0]
            };

            // Names the snapshot reports as removed are turned into entries by the snapshot and
            // appended to Users, not to RemovedUsers.
            var removedUsers = !SyncSnapshot.Exists(snapshot) ? new string[0] : snapshot.CollectRemoved(state);
            if (removedUsers.Any()) {
                result.Users = result.Users.Concat(removedUsers.Select(snapshot.CreateRemoved)).ToArray();
            }

            return result;
        }

        /// <summary>
        /// A null input gives an empty array rather than null, so callers can enumerate the result
        /// directly.
        /// </summary>
        internal static NotificationSetting[] GetNotificationSettings(BTSTypes.NotificationSetting[] notificationSettings) {
            if (notificationSettings != null) {
                return notificationSettings.Select(GetNotificationSetting).ToArray();
            } else {
                return new NotificationSetting[0];
            }
        }

        /// <summary>
        /// The server's Body field maps to EmailBodyText; Type, Subject and Footer are copied
        /// unchanged.
        /// </summary>
        internal static NotificationSetting GetNotificationSetting(BTSTypes.NotificationSetting notificationSetting) {
            return new NotificationSetting() {
                Type = notificationSetting.Type,
                Subject = notificationSetting.Subject,
                EmailBodyText = notificationSetting.Body,
                Footer = notificationSetting.Footer
            };
        }

        /// <summary>
        /// Requests project-level configurations; ReadProjectInfo passes the project's connect key
        /// as repositoryId.
        /// </summary>
        internal static ICollection<EBStorageSettings> GetEbStorageSettings(Repository wsgClient,
            ILogContext logScope, string repositoryId, Guid projectId) {
            return GetAssetWiseConfigurations(wsgClient, logScope, repositoryId, projectId, AssetWiseConfigurationEntityType.Project);
        }

        /// <summary>
        /// Returns null when portalUri is blank or is not an absolute, well-formed URI, so
        /// PortalInfo.SettingsUri may be null.
        /// </summary>
        private static Uri CreatePortalSettingsUri(string portalUri, string projectBentleyConnectKey, Guid projectId) {
            if (string.IsNullOrWhiteSpace(portalUri) || !Uri.IsWellFormedUriString(portalUri, UriKind.Absolute)) {
                return null;
            }

            // Standard relative resolution applies: a base ending in "/portal/" gives
            // "/portal/{key}/ProjectSettings/{id}", but a base ending in "/portal" without the
            // slash replaces that segment and gives "/{key}/ProjectSettings/{id}".
            return new Uri(new Uri(portalUri), string.Format("{0}/ProjectSettings/{1}", projectBentleyConnectKey, projectId));
        }

        /// <summary>
        /// Returns a single rule: Subject is mandatory and must be between 1 and 255 characters.
        /// </summary>
        public static ValidationParameter[] GetValidationParameters() {
            return new[] {
                new ValidationParameter() {
                    Name = "Subject",
                    IsMandatory = true,
                    MinLength = 1,
                    MaxLength = 255
                }
            };
        }

        /// <summary>
        /// Blocking wrapper around UpdateProjectAsync. The work runs on the thread pool, so the
        /// await inside does not need the caller's synchronization context. Any failure surfaces
        /// from Wait wrapped in an AggregateException.
        /// </summary>
        public static void UpdateProject(ILogContext context, string repositoryId, Repository wsgClient, PWProjectInfo oldInfo, PWProjectInfo newInfo, Project wsgProject, bool isSnapshotMissing = false) {
            Task.Run(() => UpdateProjectAsync(context, repositoryId, wsgClient, oldInfo, newInfo, wsgProject, isSnapshotMissing)).Wait();
        }

        /// <summary>
        /// All update work is done by ProjectInfoUpdater, which receives both the old and the new
        /// info.
        /// </summary>
        public static async Task UpdateProjectAsync(ILogContext context, string repositoryId, Repository wsgClient, PWProjectInfo oldInfo, PWProjectInfo newInfo, Project wsgProject, bool isSnapshotMissing = false) {
            var updater = new ProjectInfoUpdater(context, repositoryId, wsgClient, oldInfo, newInfo, wsgProject, isSnapshotMissing);
            await updater.UpdateProjectAsync().ConfigureAwait(false);
        }

        #region Copy Transmittal
        /// <summary>
        /// Issued, Superseded and Partial all count as issued; every other status counts as not yet
        /// issued.
        /// </summary>
        public static bool HasNotBeenIssued(IssueStatus issueStatus) {
            return issueStatus != IssueStatus.Issued
                && issueStatus != IssueStatus.Superseded
                && issueStatus != IssueStatus.Partial;
        }

        /// <summary>
        /// Defined as the exact negation of HasNotBeenIssued, so the two methods always give
        /// opposite answers.
        /// </summary>
        public static bool HasBeenIssued(IssueStatus issueStatus) {
            return !HasNotBeenIssued(issueStatus);
        }

        /// <summary>
        /// Builds a request without sending it. It selects only attributes, classifications, the
        /// classification-required flag and scheduling settings, for the project whose Uri equals
        /// the key.
        /// </summary>
        internal static IGetAllRequestMessage<Project> GetProjectAttributesRequest(Repository wsgClient, string bentleyConnectKey) {
            return wsgClient.Projects.GetAllRequest(bentleyConnectKey,
                                        x => new { x.Attributes, x.Classifications, x.IsClassificationRequired, x.SchedulingSettings },
                                        x => x.Uri == bentleyConnectKey);
        }

        /// <summary>
        /// Fetches configurations for an incoming RFI, identified by the package's Id.
        /// </summary>
        internal static ICollection<EBStorageSettings> GetEbStorageSettings(Repository wsgClient, ILogContext logScope, string repositoryId, IncomingRFI package) {
            return GetAssetWiseConfigurations(wsgClient, logScope, repositoryId, package.Id, AssetWiseConfigurationEntityType.IncomingPackage);
        }

        /// <summary>
        /// Fetches configurations for an outgoing RFI, identified by the package's Id.
        /// </summary>
        internal static ICollection<EBStorageSettings> GetEbStorageSettings(Repository wsgClient, ILogContext logScope, string repositoryId, OutgoingRFI package) {
            return GetAssetWiseConfigurations(wsgClient, logScope, repositoryId, package.Id, AssetWiseConfigurationEntityType.OutgoingPackage);
        }

        /// <summary>
        /// Logs the call, then wraps each returned configuration in EBStorageSettings. The result
        /// is copied into an array, so later enumeration makes no further server calls.
        /// </summary>
        private static ICollection<EBStorageSettings> GetAssetWiseConfigurations(Repository wsgClient, ILogContext logScope, string repositoryId,
            Guid packageId, AssetWiseConfigurationEntityType type) {

            logScope.Log("Client.Operations.GetAssetWiseConfigurations ({0}, {1}, {2})", repositoryId, packageId, type);
            var settings = wsgClient.Operations.GetAssetWiseConfigurations(repositoryId, packageId, type);

            return settings.Select(c => new EBStorageSettings(c)).ToArray();
        }
        #endregion
    }
}
