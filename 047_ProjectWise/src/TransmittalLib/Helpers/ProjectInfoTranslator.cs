/*
 * Converts between a WSG project record and the PWProjectInfo model used by the transmittal code,
 * in both directions. ReadProjectInfo builds the model from project fields, named project
 * attributes and an optional SyncSnapshot of members. UpdateProject diffs an old and a new model
 * and turns the differences into queued requests: attribute writes, column-template changes
 * (through UpdateProjectAttributeSet and its helpers) and a bulk participant save. The order of
 * calls matters: the multipart batch runs first, then post-request actions swap temporary template
 * ids for server ids, then the reorder, the snapshot save and the participant save, and template
 * deletions run last.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ProjectWise.Deliverables.Management.Client.Managed;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Newtonsoft.Json;
using ProjectWise;
using TransmittalTypes;
using WSGSharp;

namespace TransmittalLib.Helpers
{
    /// <summary>
    /// Stateless helpers; each method works only on its arguments and the shared TransmittalLibrary
    /// instance.
    /// </summary>
    public static class ProjectInfoTranslator
    {
        /// <summary>
        /// Builds a PWProjectInfo for one project. currentUser is only stored on the result. When
        /// snapshot is null, Participants stays empty and no removed users are appended.
        /// </summary>
        internal static PWProjectInfo ReadProjectInfo(Project wsgProject, string currentUser, ProjectId pwProjectId, SyncSnapshot snapshot = null)
        {
            // Passed to SyncSnapshot.Convert for every participant, so each converted person can
            // be compared with the project manager's email.
            var projectManager = wsgProject.ProjectManager == null ? null : wsgProject.ProjectManager.Account.Email;
            // When NumberingSettings is present, it must hold exactly one Submittal entry and
            // exactly one Transmittal entry, because Single throws on none or several. trViewId
            // falls back to -1 when the attribute is missing or not an integer. A CurrentDxMatrix
            // whose Id is Guid.Empty is reported as null, the same as no matrix.
            var result = new PWProjectInfo
            {
                IsTurnOff = !wsgProject.IsEnabled,
                InternalParticipants = new PWInternalParticipantPermissions
                {
                    Users = wsgProject.ProjectParticipants == null ? new PWTrInternalPerson[0] : wsgProject.ProjectParticipants.Select(p => SyncSnapshot.Convert(projectManager, snapshot, p)).ToArray(),
                    Participants = snapshot == null ? new PWTrParticipant[0] : snapshot.Participants.Select(p=>new PWTrParticipant
                    {
                        Key = p.Key, 
                        IsAdmin = p.Value.IsAdmin,
                        IsRightPublishTransmittal = p.Value.IsRightPublishTransmittal, 
                        IsRightReceiveSubmittal = p.Value.IsRightReceiveSubmittal,
                        IsRightViewPackage = p.Value.IsRightViewPackage,
                        Name = p.Value.Label,
                        Type = p.Value.Type,
                        OriginalState = p.Value.OriginalState,
                        Role = p.Value.Role, 
                        OriginalRole = p.Value.OriginalRole,
                        ExplicitlyAdded = p.Value.ExplicitlyAdded
                    }).ToArray(),
                    Roles = new PWTrRole[0]
                },
                SubmittalNumberingRules = new NumberingRules(wsgProject.NumberingSettings == null ? null : wsgProject.NumberingSettings.Single(x => x.Type == ProjectNumberingSettingType.Submittal).CodePrefixTemplate, 10u),
                TransmittalNumberingRules = new NumberingRules(wsgProject.NumberingSettings == null ? null : wsgProject.NumberingSettings.Single(x => x.Type == ProjectNumberingSettingType.Transmittal).CodePrefixTemplate, 10u),

                notifications = wsgProject.NotificationSettings==null? new TransmittalTypes.NotificationSetting[0] : wsgProject.NotificationSettings.Select(ns => new TransmittalTypes.NotificationSetting
                {
                    Type = ns.Type,
                    Subject = ns.Subject,
                    EmailBodyText = ns.Body,
                    Footer = ns.Footer
                }).ToArray(),

                trViewId = GetIntProjectAttribute(wsgProject.Attributes, "TrViewId", -1),
                trViewName = GetStringProjectAttribute(wsgProject.Attributes, "TrViewName"),

                ProjectWiseUri = GetStringProjectAttribute(wsgProject.Attributes, "PW_PROJ_URI"),
                ProjectWisePath = GetStringProjectAttribute(wsgProject.Attributes, "PW_PROJ_PATH"),
                ProjectWiseName = GetStringProjectAttribute(wsgProject.Attributes, "PW_PROJ_NAME"),
                LinkedProjectID = GetGuidProjectAttribute(wsgProject.Attributes, "PW_PROJ_ID"),

                BentleyConnectKey = wsgProject.BentleyConnectKey,

                incDataStorage = PWDataStorage.GetObject(GetStringProjectAttribute(wsgProject.Attributes, "PW_PROJ_STORAGE")),

                portalInfo = new PWPortalProjectInfo
                {
                    DocumentController = wsgProject.DocumentController == null? null : wsgProject.DocumentController.Account.Email,
                    Manager = wsgProject.ProjectManager == null ? null : wsgProject.ProjectManager.Account.Email,
                    Name = wsgProject.Name,
                    SettingsUri = CreatePortalSettingsUri(wsgProject),
                },

                CoverLetterTemplates = wsgProject.CoverLetterTemplates,

                CurrentDxMatrix = (wsgProject.CurrentDxMatrix == null || wsgProject.CurrentDxMatrix.Id == Guid.Empty? null : wsgProject.CurrentDxMatrix),
                
                SnapshotStatus = SyncSnapshot.GetStatus(snapshot)
            };

            // A missing PW_PROJ_ID attribute yields Guid.Empty, so a project not yet linked
            // anywhere counts as the first link. A stored id equal to this PW project's persistent
            // id also counts.
            result.IsFirstLinkedProject = result.LinkedProjectID == Guid.Empty ||
                                          result.LinkedProjectID == pwProjectId.PersistentId;

            // The project is shown disabled when it is switched off, or when it is already linked
            // to a different PW project.
            result.IsDisabled = !wsgProject.IsEnabled || !result.IsFirstLinkedProject;
            result.CurrentUserEmail = currentUser;

            // The snapshot receives the lowercased emails of the current participants. Each email
            // it returns is appended as a user with every right and flag off, carrying its last
            // sync state from the snapshot.
            var removed = snapshot == null ? new string[0] : snapshot.CollectRemoved(result.InternalParticipants.Users.Select(u=>u.Email.ToLower()));
            if (removed.Any())
            {
                result.InternalParticipants.Users =
                    result.InternalParticipants.Users.Concat(removed.Select(email => new PWTrInternalPerson
                    {
                        IsAdmin = false,
                        IsRightPublishTransmittal = false,
                        IsRightReceiveSubmittal = false,
                        IsRightViewPackage = false,
                        IsProjectManager = false,
                        Email = email,
                        LastSnapshot = snapshot.FindOriginalSyncState(email),
                        ExplicitlyAdded = false
                    })).ToArray();
            }

            // Only the first template set is read. UpdateProjectAttributeSet also works only on
            // element 0, so any further sets are never shown or edited.
            if (wsgProject.PackageItemAttributeTemplatesSets != null &&
                wsgProject.PackageItemAttributeTemplatesSets.Any())
            {
                var wsgSet = wsgProject.PackageItemAttributeTemplatesSets[0];
                result.AttributeSet =
                    wsgSet.ItemAttributeTemplates.Select(PWTransmittal.CreatePWAttribute).ToArray();
            }

            // A null Purposes list gives an empty array. Each purpose's Responses list, however,
            // is enumerated directly and must be non-null. eBUri is always left null on both
            // purposes and responses.
            var purps = new List<TransmittalPurpose>();
            foreach (var purpose in wsgProject.Purposes ?? new ProjectPurpose[0])
            {
                var p = new TransmittalPurpose { Id = purpose.Id, Name = purpose.Name, isAckRequired = purpose.IsAcknowledgeRequired,isResponseRequired = purpose.IsResponseRequired, eBUri = null};
                var resps = new List<TransmittalResponse>();
                foreach(var r in purpose.Responses)resps.Add(new TransmittalResponse {Id = r.Id, eBUri = null, Name = r.Name, Type = r.Type.ToPWResponseType()});
                p.Responses = resps.ToArray();
                purps.Add(p);
            }
            result.purposes = purps.ToArray();

            // The Classification attribute holds a JSON array of strings. If the attribute is
            // absent, or its JSON is the literal null, AvailableClassifications keeps its default.
            // Malformed JSON throws from JsonConvert.
            var availableGroupingsAttribute = wsgProject.Attributes == null
                ? null
                : wsgProject.Attributes.FirstOrDefault(x => x.Name == "Classification");
            List<string> availableGroupings = null;
            if (availableGroupingsAttribute != null)
            {
                availableGroupings = JsonConvert.DeserializeObject<List<string>>(availableGroupingsAttribute.Value);
            }
            if (availableGroupings != null)
            {
                result.AvailableClassifications = availableGroupings.ToArray();
            }

            return result;
        }

        /// <summary>
        /// Returns null unless the library's portal URI is a non-blank, well-formed absolute URI.
        /// </summary>
        private static Uri CreatePortalSettingsUri(Project wsgProject)
        {
            var portalUri = TransmittalLibrary.GetInstance().UrlProvider.PortalUri;
            if (string.IsNullOrWhiteSpace(portalUri) || !Uri.IsWellFormedUriString(portalUri, UriKind.Absolute))
            {
                return null;
            }

            // The relative part is key/ProjectSettings/id. It is resolved against the portal URI
            // by standard Uri rules, so a base path without a trailing slash loses its last
            // segment.
            return new Uri(new Uri(portalUri),
                string.Format("{0}/ProjectSettings/{1}", wsgProject.BentleyConnectKey, wsgProject.Id));
        }

        /// <summary>
        /// Returns defaultValue when the list is null, the name is absent, or the value does not
        /// parse. NumberStyles.Any with the invariant culture accepts separators and signs: "1,000"
        /// gives 1000, " -5 " gives -5, "12.0" gives 12, but "12.5" fails and returns the default.
        /// </summary>
        private static int GetIntProjectAttribute(IEnumerable<BTSTypes.Attribute> projectAttributes, string attributeName, int defaultValue)
        {
            if (projectAttributes == null)
            {
                return defaultValue;
            }

            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            int result;
            if (attribute == null ||
                !Int32.TryParse(attribute.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
            {
                return defaultValue;
            }

            return result;
        }

        /// <summary>
        /// The name match is case-sensitive and the first match wins. A null list or a missing name
        /// gives null rather than an empty string.
        /// </summary>
        internal static String GetStringProjectAttribute(IEnumerable<ProjectAttribute> projectAttributes, string attributeName)
        {
            if (projectAttributes == null)
            {
                return null;
            }

            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            return attribute == null ? null : attribute.Value;
        }

        /// <summary>
        /// A null list, a missing attribute or an empty value gives Guid.Empty. Any non-empty value
        /// must be a valid GUID text, because Guid.Parse throws FormatException otherwise.
        /// </summary>
        internal static Guid GetGuidProjectAttribute(IEnumerable<BTSTypes.Attribute> projectAttributes, string attributeName)
        {
            if (projectAttributes == null)
            {
                return Guid.Empty;
            }

            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            return attribute == null || String.IsNullOrEmpty(attribute.Value) ? Guid.Empty : Guid.Parse(attribute.Value);
        }

        /// <summary>
        /// Returns a new array on every call, with one rule: Subject is mandatory and 1 to 255
        /// characters long.
        /// </summary>
        public static ValidationParameter[] GetValidationParameters()
        {
            return new ValidationParameter[]
                {
                    new ValidationParameter {Name = "Subject", IsMandatory = true, MinLength = 1, MaxLength = 255},
                };
        }

        /// <summary>
        /// Produces two attributes named TrNumPrefix and TrNumWidth for transmittals, or
        /// SmNumPrefix and SmNumWidth for submittals, holding the rule's Prefix and Width.
        /// </summary>
        private static IEnumerable<BTSTypes.Attribute> MakeNumberingAttributes(NumberingRules rule, bool isTransmittal)
        {
            var prefixPrefix = isTransmittal ? "Tr" : "Sm";
            return new[]
            {
                new BTSTypes.Attribute(rule.Prefix) { Name = prefixPrefix + "NumPrefix" },
                new BTSTypes.Attribute(rule.Width) { Name = prefixPrefix + "NumWidth" }
            };
        }

        /// <summary>
        /// Writes the differences between oldInfo and newInfo back to the project. Rights are
        /// judged from the caller's entry in oldInfo, not newInfo. Nothing is sent for fields that
        /// compare equal. wsgProject supplies the ids of existing attributes and templates, so it
        /// should be the same record oldInfo was read from.
        /// </summary>
        public static void UpdateProject(string repositoryId, Repository wsgClient,
            PWProjectInfo oldInfo,
            PWProjectInfo newInfo,
            Project wsgProject)
        {
            var wsgProjGuid = wsgProject.Id;

            // Case-insensitive match on the stored current-user email. Admin status comes from the
            // old state, so a user who ticks their own admin flag in newInfo gains no extra rights
            // in this call.
            var currentTeamMember = oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, oldInfo.CurrentUserEmail, StringComparison.CurrentCultureIgnoreCase));
            var currentUserIsAdmin = currentTeamMember!=null && currentTeamMember.IsAdmin;

            // Any user may change the four PW link attributes. Numbering rules, the view id and
            // name, and data storage are written only when the current user is an admin.
            var projAttributes = new List<BTSTypes.Attribute>();
            if (oldInfo.ProjectWiseUri != newInfo.ProjectWiseUri)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.ProjectWiseUri)
                {
                    Name = "PW_PROJ_URI"
                });
            }
            if (oldInfo.ProjectWisePath != newInfo.ProjectWisePath)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.ProjectWisePath)
                {
                    Name = "PW_PROJ_PATH"
                });
            }
            if (oldInfo.ProjectWiseName != newInfo.ProjectWiseName)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.ProjectWiseName)
                {
                    Name = "PW_PROJ_NAME"
                });
            }
            if (oldInfo.LinkedProjectID != newInfo.LinkedProjectID)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.LinkedProjectID.ToString())
                {
                    Name = "PW_PROJ_ID"
                });
            }
            // Equals decides whether anything changed. A change produces both the prefix and the
            // width attributes together. The old rules object must be non-null.
            if (currentUserIsAdmin && !oldInfo.TransmittalNumberingRules.Equals(newInfo.TransmittalNumberingRules))
            {
                projAttributes.AddRange(MakeNumberingAttributes(newInfo.TransmittalNumberingRules, true));
            }
            if (currentUserIsAdmin && !oldInfo.SubmittalNumberingRules.Equals(newInfo.SubmittalNumberingRules))
            {
                projAttributes.AddRange(MakeNumberingAttributes(newInfo.SubmittalNumberingRules, false));
            }

            if (currentUserIsAdmin && oldInfo.trViewId != newInfo.trViewId)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.trViewId)
                {
                    Name = "TrViewId"
                });
            }
            if (currentUserIsAdmin && oldInfo.trViewName != newInfo.trViewName)
            {
                projAttributes.Add(new BTSTypes.Attribute(newInfo.trViewName)
                {
                    Name = "TrViewName"
                });
            }
            // incDataStorage on oldInfo must be non-null for Equals to be called. The new value is
            // stored as the string form produced by PWDataStorage.GetString.
            if (currentUserIsAdmin && !oldInfo.incDataStorage.Equals(newInfo.incDataStorage))
            {
                projAttributes.Add(new BTSTypes.Attribute(PWDataStorage.GetString(newInfo.incDataStorage))
                {
                    Name = "PW_PROJ_STORAGE"
                });
            }

            // requests go out in one multipart batch. requestsToDelete run separately after
            // everything else. postRequestActions run right after the batch, once server responses
            // exist.
            List<ICrudRequestMessage> requests = new List<ICrudRequestMessage>();
            List<ICrudRequestMessage> requestsToDelete = new List<ICrudRequestMessage>();
            var postRequestActions = new List<Action>();

            if (projAttributes.Count > 0)
            {
                // wsgProject.Attributes must be non-null here. SingleOrDefault throws if two
                // existing attributes share a name.
                var attrs = wsgProject.Attributes;
                foreach (var attr in projAttributes)
                {
                    var existing = attrs.SingleOrDefault(x => x.Name == attr.Name);
                    if (existing != null)
                    {
                        // An existing attribute gets only its Value updated; its stored data type
                        // is kept. A missing one is created with the new attribute's DataType and
                        // linked to the project id.
                        requests.Add(wsgClient.ProjectAttributes.UpdateRequest(repositoryId, existing.Id,
                            new ProjectAttribute {Value = attr.Value},
                            x => x.Value
                        ));
                    }
                    else
                    {
                        requests.Add(wsgClient.ProjectAttributes.CreateRequest(repositoryId, attr.Name, attr.DataType,
                            attr.Value, wsgProjGuid));
                    }
                }
            }

            // The column set is rewritten only by an admin, only when newInfo carries a set, and
            // only when the view id changed or ColumnSetsAreEqual finds a difference. Because of
            // the null check, ColumnSetsAreEqual never receives a null newAttributes here.
            var shouldUpdatePackageItemAttributeTemplatesSet = currentUserIsAdmin &&
                                                               newInfo.AttributeSet != null &&
                                                               (oldInfo.trViewId != newInfo.trViewId ||
                                                                !ColumnSetsAreEqual(
                                                                    oldInfo.AttributeSet,
                                                                    newInfo.AttributeSet));

            // Holds template ids in the desired display order. New templates enter as temporary
            // ids and are replaced with server ids after the batch.
            List<Guid> newOrder = new List<Guid>();

            if (shouldUpdatePackageItemAttributeTemplatesSet)
            {
                // A project with no template set gets no column changes, even when an admin edited
                // them.
                if (wsgProject.PackageItemAttributeTemplatesSets != null &&
                    wsgProject.PackageItemAttributeTemplatesSets.Any())
                {
                    UpdateProjectAttributeSet(repositoryId,wsgClient, wsgProject, newInfo.AttributeSet, requests,
                        requestsToDelete, newOrder, postRequestActions);
                }
            }

            // The snapshot is rebuilt from scratch out of newInfo's participants and users. It is
            // saved further down only if SaveSnapshot's rights check passes.
            var memberSnapshot = new SyncSnapshot();

            PWTrInternalPerson currentUser = null;

            var users = new BTSTypes.Operations.SaveProjectParticipantsRequest();
            foreach (var m in newInfo.InternalParticipants.Participants)
            {
                memberSnapshot.AddParticipant(m);
            }
            var participantEmails = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Users with empty emails are skipped entirely and never enter participantEmails.
            // Losing the view right is how the model marks a member for removal.
            foreach (var participant in newInfo.InternalParticipants.Users)
            {
                if (!string.IsNullOrEmpty(participant.Email))
                {
                    var markedToRemove = !participant.IsRightViewPackage;
                    participantEmails.Add(participant.Email);
                    memberSnapshot.AddUser(participant);
                    // Guid.Empty marks a member not yet on the server. An admin creates them with
                    // the permissions as given. A non-admin team member first intersects those
                    // permissions with their own, so they cannot grant more than they hold.
                    // Callers with no team-member entry send nothing. Members marked for removal
                    // are never created.
                    if (participant.Id == Guid.Empty)
                    {
                        InternalUserPermissions permissions = participant;
                        bool executed = currentUserIsAdmin;
                        if (!currentUserIsAdmin && currentTeamMember != null)
                        {
                            currentTeamMember.Intersect(ref permissions);
                            executed = true;
                        }
                        if (executed && !markedToRemove)
                        {
                            // The role is Owner when the effective permissions include admin, and
                            // Viewer otherwise.
                            users.AddCreateRequest(participant.Email, permissions.IsRightPublishTransmittal, permissions.IsRightReceiveSubmittal, permissions.IsRightViewPackage, permissions.IsAdmin ? ProjectParticipantRole.Owner : ProjectParticipantRole.Viewer, participant.RoleTitle);
                        }
                    }
                    else
                    {
                        // Existing members are matched to their old entry by case-insensitive
                        // email. With no old match, nothing is sent for them.
                        var oldParticipant = oldInfo.InternalParticipants.Users.FirstOrDefault(u =>
                            string.Equals(u.Email, participant.Email, StringComparison.InvariantCultureIgnoreCase));
                        if (oldParticipant != null)
                        {
                            if (markedToRemove)
                            {
                                users.AddDeleteRequest(participant.Id);
                            }
                            else if (oldParticipant.IsRightPublishTransmittal != participant.IsRightPublishTransmittal ||
                                     oldParticipant.IsRightReceiveSubmittal != participant.IsRightReceiveSubmittal ||
                                     oldParticipant.IsRightViewPackage != participant.IsRightViewPackage
                                     || (currentUserIsAdmin && oldParticipant.IsAdmin != participant.IsAdmin || oldParticipant.RoleTitle != participant.RoleTitle))
                            {
                                // The caller's own entry is not placed in the bulk save. It is
                                // kept aside and sent as a single update inside the multipart
                                // batch below.
                                if (participant.Email.Equals(oldInfo.CurrentUserEmail,
                                    StringComparison.InvariantCultureIgnoreCase))
                                {
                                    currentUser = participant;
                                }
                                else
                                {
                                    // Owner needs the new admin flag and either an admin caller or
                                    // a member who was already admin. Example: a non-admin caller
                                    // editing a former admin who stays admin keeps Owner; a member
                                    // newly flagged admin by a non-admin caller gets Viewer.
                                    users.AddUpdateRequest(new ProjectParticipant
                                    {
                                        Id = participant.Id,
                                        CanIssue = participant.IsRightPublishTransmittal,
                                        CanReview = participant.IsRightViewPackage,
                                        CanReceive = participant.IsRightReceiveSubmittal,
                                        RoleTitle = participant.RoleTitle,
                                        Role =
                                            (currentUserIsAdmin || oldParticipant.IsAdmin) && participant.IsAdmin ? ProjectParticipantRole.Owner : ProjectParticipantRole.Viewer
                                    });
                                }
                            }
                        }
                    }
                }
            }

            // Only admins delete members. Any old user with an Id whose email no longer appears
            // among the new users, compared case-insensitively, is removed.
            foreach (var user in oldInfo.InternalParticipants.Users)
            {
                if (currentUserIsAdmin)
                {
                    if (!string.IsNullOrEmpty(user.Email) && !participantEmails.Contains(user.Email))
                    {
                        if (user.Id != Guid.Empty)
                        {
                            users.AddDeleteRequest(user.Id);
                        }
                    }
                }
            }

            // This flag keeps the snapshot from being saved more than once across the two
            // SaveSnapshot calls.
            var snapshotSaved = false;
            if (currentUser!=null)
            {
                // When the caller is dropping their own publish right, the snapshot is saved
                // before the batch that lowers it. The rights check inside SaveSnapshot uses the
                // old team-member entry.
                if (!currentUser.IsRightPublishTransmittal)
                {
                    SaveSnapshot(wsgClient, repositoryId, wsgProjGuid, currentTeamMember, memberSnapshot, ref snapshotSaved);
                }

                // The selector names the five fields that the update request includes.
                requests.Add(wsgClient.ProjectParticipants.UpdateRequest(repositoryId, currentUser.Id, new ProjectParticipant
                    {
                        CanIssue = currentUser.IsRightPublishTransmittal,
                        CanReview = currentUser.IsRightViewPackage,
                        CanReceive = currentUser.IsRightReceiveSubmittal,
                        RoleTitle = currentUser.RoleTitle,
                        Role = currentUser.IsAdmin ? ProjectParticipantRole.Owner : ProjectParticipantRole.Viewer
                    },
                    x => new
                        {
                            x.CanIssue,
                            x.CanReview,
                            x.CanReceive,
                            x.RoleTitle,
                            x.Role
                        }
                    ));
            }

            if (requests.Count > 0)
            {
                // The response sequence is walked to the end; its items are not used.
                foreach (var response in wsgClient.ExecuteMultipartRequest(requests))
                {
                }

                // Each action reads a create request's Response. They must run after the batch,
                // and before the reorder that needs the real ids.
                foreach (var postRequestAction in postRequestActions)
                {
                    postRequestAction();
                }

                // A failed reorder is ignored. The reorder runs only when the batch ran and
                // newOrder holds ids.
                try
                {
                    if (newOrder.Any())
                    {
                        wsgClient.Operations.ReorderProjectSetItemAttributeTemplates(repositoryId, newOrder);
                    }
                }
                catch
                {
                }
            }

            // Saves the snapshot when it was not saved earlier and the caller's old entry is admin
            // or may publish.
            SaveSnapshot(wsgClient, repositoryId, wsgProjGuid, currentTeamMember, memberSnapshot, ref snapshotSaved);

            // The bulk participant save is sent only when it holds at least one create, update or
            // delete, and notifications are turned off.
            if (users.CreateRequests.Count + users.UpdateRequests.Count + users.DeleteRequests.Count > 0)
            {
                users.SendNotifications = false;
                wsgClient.Operations.SaveProjectParticipants(repositoryId, users);
            }

            // Template deletions run last, after the reorder, and any failure is ignored.
            if (requestsToDelete.Count > 0)
            {
                try
                {
                    wsgClient.ExecuteMultipartRequest(requestsToDelete);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Saves only for a non-null person who is admin or may publish. It then sets the flag so
        /// later calls do nothing.
        /// </summary>
        private static void SaveSnapshot(Repository wsgClient, 
            string repositoryId, 
            Guid wsgProjGuid, 
            PWTrInternalPerson currentUser,
            SyncSnapshot snapshot, 
            ref bool snapshotSaved)
        {
            if(snapshotSaved)return;
            if (currentUser != null && (currentUser.IsAdmin || currentUser.IsRightPublishTransmittal))
            {
                snapshot.Save(wsgClient, repositoryId, wsgProjGuid);
                snapshotSaved = true;
            }
        }

        /// <summary>
        /// Matches the desired columns against the project's first template set. A column with a
        /// TemplateId keeps that template. A column without one takes an unclaimed template with
        /// the same case-insensitive name and updates its metadata. Otherwise a new template is
        /// created. Unclaimed templates left over are queued for deletion.
        /// </summary>
        private static void UpdateProjectAttributeSet(string repositoryId, Repository wsgClient, 
            BTSTypes.Project wsgProject,
            TransmittalPWAttribute[] attributeSet,
            List<ICrudRequestMessage> requests,
            List<ICrudRequestMessage> requestsToDelete,
            List<Guid> newOrder,
            List<Action> postRequestActions)
        {
            var wsgProjGuid = wsgProject.Id;

            // ToDictionary throws if two columns share a non-empty TemplateId.
            var existingAttributes = attributeSet
                .Where(x => x.TemplateId != Guid.Empty)
                .ToDictionary(x => x.TemplateId, x => x);

            var wsgSet = wsgProject.PackageItemAttributeTemplatesSets[0];
            var wsgSetTemplates = new Dictionary<string, ProjectSetItemAttributeTemplate>();
            var processedSetTemplates = new HashSet<string>();
            // Only templates not claimed by id are indexed by lowercased name. Dictionary.Add
            // throws if two of them differ only in case.
            foreach (var tmplate in wsgSet.ItemAttributeTemplates)
            {
                if (!existingAttributes.ContainsKey(tmplate.Id))
                {
                    wsgSetTemplates.Add(tmplate.Name.ToLower(), tmplate);
                }
            }

            // Names of id-bound columns are recorded first, so a later column without an id but
            // with the same name is skipped instead of matching or creating a second template.
            foreach (var pwAttribute in attributeSet)
            {
                var lowerName = pwAttribute.Name.ToLower();
                if (pwAttribute.TemplateId != Guid.Empty)
                {
                    processedSetTemplates.Add(lowerName);
                }
            }

            // Example: the set holds A (id1) and B (id2), and the columns are [A with id1, "b"
            // without id, C without id]. A adds id1. "b" matches B, updates it, adds id2 and
            // removes it from the leftovers. C is created under a temporary id. Nothing is left to
            // delete.
            foreach (var pwAttribute in attributeSet)
            {
                if (pwAttribute.TemplateId != Guid.Empty)
                {
                    newOrder.Add(pwAttribute.TemplateId);
                    continue;
                }

                var lowerName = pwAttribute.Name.ToLower();
                // Among columns without an id, the first one with a given name wins; later
                // duplicates are dropped.
                if(processedSetTemplates.Contains(lowerName))continue;
                processedSetTemplates.Add(lowerName);


                ProjectSetItemAttributeTemplate existing;
                if (wsgSetTemplates.TryGetValue(lowerName, out existing))
                {
                    newOrder.Add(existing.Id);
                    UpdateProjectAtribute(repositoryId, wsgClient, wsgProjGuid, wsgSet.Id, pwAttribute, existing, requests);
                    wsgSetTemplates.Remove(lowerName);
                    continue;
                }
                AttributeDataType dt;
                // A FileSize or UploadTime association fixes the type regardless of the column
                // type. Every other case, including FileName, uses the column's own type, and
                // unknown types fall back to String.
                switch (pwAttribute.FileSystemAssociation)
                {
                    case AttributeFileAsociation.FileSize:
                        dt = AttributeDataType.IntegerSizeInBytes;
                        break;
                    case AttributeFileAsociation.UploadTime:
                        dt = AttributeDataType.DateTime;
                        break;
                    default:
                        switch (pwAttribute.DataType)
                        {
                            case PWViewColumnDataType.DateTime:
                                dt = AttributeDataType.DateTime;
                                break;
                            case PWViewColumnDataType.Boolean:
                                dt = AttributeDataType.Boolean;
                                break;
                            case PWViewColumnDataType.Decimal:
                                dt = AttributeDataType.Decimal;
                                break;
                            case PWViewColumnDataType.Integer:
                                dt = AttributeDataType.Integer;
                                break;
                            case PWViewColumnDataType.IntegerSizeInBytes:
                                dt = AttributeDataType.IntegerSizeInBytes;
                                break;
                            default:
                                dt = AttributeDataType.String;
                                break;
                        }
                        break;
                }

                // The template and its metadata attributes are created in the same batch. The
                // metadata attributes refer to the template through its temporary id.
                var request = wsgClient.ProjectSetItemAttributeTemplates.CreateRequest(
                    repositoryId,
                    pwAttribute.Name, dt,
                    wsgSet.Id, wsgProjGuid);
                requests.Add(request);
                // Remembers this template's slot in newOrder, so the action added below can
                // overwrite the temporary id with the server id after the batch.
                var idx = newOrder.Count;
                newOrder.Add(request.TemporaryId);

                requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(repositoryId,
                    "TransmittalPWAttribute.TableId",
                    AttributeDataType.Integer,
                    pwAttribute.TableId.ToString(),
                    request.TemporaryId,
                    wsgSet.Id,
                    wsgProjGuid));
                requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(repositoryId,
                    "TransmittalPWAttribute.FieldId",
                    AttributeDataType.Integer,
                    pwAttribute.FieldId.ToString(),
                    request.TemporaryId,
                    wsgSet.Id,
                    wsgProjGuid));
                requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(repositoryId,
                    "TransmittalPWAttribute.FieldName",
                    AttributeDataType.String,
                    pwAttribute.FieldName,
                    request.TemporaryId,
                    wsgSet.Id,
                    wsgProjGuid));
                requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(repositoryId, 
                    "PWAttribute",
                    AttributeDataType.String,
                    pwAttribute.Name,
                    request.TemporaryId,
                    wsgSet.Id,
                    wsgProjGuid));

                postRequestActions.Add(() => newOrder[idx] = request.Response.Id);

                // The association is stored as the integer value of FileSystemAttribute, written
                // in invariant culture.
                if (pwAttribute.FileSystemAssociation != AttributeFileAsociation.None)
                {
                    var fsa = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                    requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(repositoryId,
                        typeof(FileSystemAttribute).Name,
                        AttributeDataType.Integer,
                        ((int) fsa).ToString(CultureInfo.InvariantCulture),
                        request.TemporaryId,
                        wsgSet.Id,
                        wsgProjGuid));
                }
            }

            // Leftover ids are appended to the end of newOrder. The reorder therefore still lists
            // them, and they are deleted only after it runs.
            foreach (var forDel in wsgSetTemplates)
            {
                var id = forDel.Value.Id;
                newOrder.Add(id);
                requestsToDelete.Add(wsgClient.ProjectSetItemAttributeTemplates.DeleteRequest(repositoryId,
                    id));
            }
        }

        /// <summary>
        /// Brings one existing template's metadata in line with the column by queuing a
        /// create-or-update for each value. A FileSystemAttribute entry left over from an earlier
        /// association is deleted when the association is now None.
        /// </summary>
        private static void UpdateProjectAtribute(string repositoryId, Repository wsgClient,
            Guid wsgProjGuid,
            Guid templateSetId,
            TransmittalPWAttribute pwAttribute,
            ProjectSetItemAttributeTemplate projectSetItemAttributeTemplate,
            List<ICrudRequestMessage> requests)
        {
            var templateAttributeId = projectSetItemAttributeTemplate.Id;

            requests.Add(GetCreateOrUpdateAttributeRequest(
                repositoryId,
                wsgClient,
                projectSetItemAttributeTemplate.Attributes,
                "TransmittalPWAttribute.TableId",
                AttributeDataType.Integer,
                pwAttribute.TableId.ToString(),
                templateAttributeId,
                templateSetId,
                wsgProjGuid));

            requests.Add(GetCreateOrUpdateAttributeRequest(
                repositoryId,
                wsgClient,
                projectSetItemAttributeTemplate.Attributes,
                "TransmittalPWAttribute.FieldId",
                AttributeDataType.Integer,
                pwAttribute.FieldId.ToString(),
                templateAttributeId,
                templateSetId,
                wsgProjGuid));

            requests.Add(GetCreateOrUpdateAttributeRequest(
                repositoryId,
                wsgClient,
                projectSetItemAttributeTemplate.Attributes,
                "TransmittalPWAttribute.FieldName",
                AttributeDataType.String,
                pwAttribute.FieldName,
                templateAttributeId,
                templateSetId,
                wsgProjGuid));

            requests.Add(GetCreateOrUpdateAttributeRequest(
                repositoryId,
                wsgClient,
                projectSetItemAttributeTemplate.Attributes,
                "PWAttribute",
                AttributeDataType.String,
                pwAttribute.Name,
                templateAttributeId,
                templateSetId,
                wsgProjGuid));

            if (pwAttribute.FileSystemAssociation != AttributeFileAsociation.None)
            {
                var fsa = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                requests.Add(GetCreateOrUpdateAttributeRequest(
                    repositoryId,
                    wsgClient,
                    projectSetItemAttributeTemplate.Attributes,
                    typeof(FileSystemAttribute).Name,
                    AttributeDataType.Integer,
                    ((int)fsa).ToString(CultureInfo.InvariantCulture),
                    templateAttributeId,
                    templateSetId,
                    wsgProjGuid)
                    );
            }
            else
            {
                var attr = projectSetItemAttributeTemplate.Attributes.FirstOrDefault(t => t.Name == typeof(FileSystemAttribute).Name);
                if (attr != null)
                {
                    requests.Add(wsgClient.ProjectSetItemAttributeTemplateAttributes.DeleteRequest(
                        repositoryId,
                        attr.Id));
                }
            }
        }


        /// <summary>
        /// Looks up an existing metadata attribute by exact name. If found, it updates only its
        /// Value and leaves the stored data type as it is. If not found, or if the array is null,
        /// it creates the attribute under the given template, set and project.
        /// </summary>
        private static ICrudRequestMessage GetCreateOrUpdateAttributeRequest(
            string repositoryId, 
            Repository wsgClient,
            ProjectPackageItemAttributeTemplateAttribute[] projectPackageItemAttributeTemplateAttribute,
            string attributeName,
            AttributeDataType attributeDataType, 
            string value, 
            Guid templateAttributeId, 
            Guid templateSetId,
            Guid wsgProjGuid)
        {
            var attribute = projectPackageItemAttributeTemplateAttribute==null ? null : projectPackageItemAttributeTemplateAttribute.FirstOrDefault(t => t.Name == attributeName);
            if (attribute != null)
            {
                return wsgClient.ProjectSetItemAttributeTemplateAttributes.UpdateRequest(
                    repositoryId,
                    attribute.Id,
                    new ProjectPackageItemAttributeTemplateAttribute { Value = value },
                    attr => attr.Value
                    );
            }
            return wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(
                repositoryId, 
                attributeName, 
                attributeDataType, 
                value, 
                templateAttributeId, 
                templateSetId, 
                wsgProjGuid);
        }

        /// <summary>
        /// Maps the three supported associations. None and any other value throw, so callers check
        /// for None first.
        /// </summary>
        private static FileSystemAttribute GetFileSystemAttribute(AttributeFileAsociation attributeFileAsociation)
        {
            switch (attributeFileAsociation)
            {
                case AttributeFileAsociation.FileName:
                    return FileSystemAttribute.FileName;
                case AttributeFileAsociation.FileSize:
                    return FileSystemAttribute.FileSize;
                case AttributeFileAsociation.UploadTime:
                    return FileSystemAttribute.UploadTime;
                default:
                    throw new Exception("Unknown attribute file association");
            }
        }

        /// <summary>
        /// Compares two column lists position by position, so a reordering counts as a change.
        /// FieldName must match at each index. Name is compared only when the old FieldName is
        /// null. Example: [{FieldName "X", Name "a"}] and [{FieldName "X", Name "b"}] count as
        /// equal. A null old list equals only a null new list.
        /// </summary>
        private static bool ColumnSetsAreEqual(
            TransmittalPWAttribute[] oldAttributes,
            TransmittalPWAttribute[] newAttributes)
        {
            if (oldAttributes == null)
            {
                return null == newAttributes;
            }
            if (oldAttributes.Length != newAttributes.Length)
            {
                return false;
            }
            for (var i = 0; i < oldAttributes.Length; i++)
            {
                if (oldAttributes[i].FieldName != newAttributes[i].FieldName)
                {
                    return false;
                }
                if (oldAttributes[i].FieldName == null && oldAttributes[i].Name != newAttributes[i].Name)
                {
                    return false;
                }
            }
            return true;
        }
    }
}
