/*
 * Pushes the differences between an old and a new PWProjectInfo for one project to a WSG
 * repository: changed project attributes, the transmittal document property template set, and the
 * internal participant list. UpdateProjectAsync runs the attribute branch and the participant
 * branch concurrently and waits for both. The two branches share one SyncSnapshotOldState, the WSG
 * client and a lazily found current user whose rights decide what may change. Attribute changes
 * are batched into request scopes and executed, then deferred actions read the create responses, a
 * template reorder is requested and template deletes run last. Participant changes go out as one
 * SaveProjectParticipants batch, except the current user's own edit, which is sent separately; a
 * sync snapshot is saved alongside, plus a delta when no snapshot existed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using Bentley.Deliverables.Gateway.TransmittalTypes;

using BRIRIBEX.Model.Enum;

using BTSTypes;
using static BTSTypes.Operations;

using WSGSharp;

using Attribute = BTSTypes.Attribute;

namespace Bentley.Deliverables.Gateway.Helpers
{
    /// <summary>
    /// One instance serves one update of one project; CurrentUser is computed from m_oldInfo on
    /// first read and then cached for the life of the instance.
    /// </summary>
    internal class ProjectInfoUpdater
    {
        /// <summary>
        /// Value lists with more than this many entries are kept out of the template create or
        /// update and applied by a later request after the main batch; a list of 25 values stays
        /// inline, a list of 30 is deferred.
        /// </summary>
        private static int LargeValueListMinCount = 25;

        /// <summary>
        /// Child log scope created in the constructor and tagged with the repository id; every log
        /// line and request scope of this instance hangs off it.
        /// </summary>
        private readonly ILogContext m_context;

        private readonly string m_repositoryId;
        private readonly Repository m_wsgClient;

        /// <summary>
        /// Old state as last synced; besides being the baseline for every comparison, it supplies
        /// the current user's email and entry.
        /// </summary>
        private readonly PWProjectInfo m_oldInfo;
        /// <summary>
        /// New desired state; each change is found by comparing it field by field with m_oldInfo.
        /// </summary>
        private readonly PWProjectInfo m_newInfo;
        /// <summary>
        /// Server-side project whose Id is the target of project-scoped requests and whose
        /// Attributes and PackageItemAttributeTemplatesSets are matched against the new state.
        /// </summary>
        private readonly Project m_wsgProject;

        /// <summary>
        /// When true, participant changes are also recorded in a SyncSnapshotDelta that is saved at
        /// the end; the delta is only created and touched in that case.
        /// </summary>
        private readonly bool m_isSnapshotMissing;

        /// <summary>
        /// Every argument except wsgClient must be non-null, or ArgumentNullException is thrown
        /// before any field is set.
        /// </summary>
        protected internal ProjectInfoUpdater(ILogContext context, string repositoryId, Repository wsgClient, PWProjectInfo oldInfo, PWProjectInfo newInfo, Project wsgProject, bool isSnapshotMissing, bool isUnitTest)
        {
            if (context == null)
                throw new ArgumentNullException(nameof(context));
            if (repositoryId == null)
                throw new ArgumentNullException(nameof(repositoryId));
            if (!isUnitTest && wsgProject == null)
                throw new ArgumentNullException(nameof(wsgProject));
            if (oldInfo == null)
                throw new ArgumentNullException(nameof(oldInfo));
            if (newInfo == null)
                throw new ArgumentNullException(nameof(newInfo));
            if (wsgProject == null)
                throw new ArgumentNullException(nameof(newInfo));

            // Derive a log scope named for this class and repository so all later log lines carry
            // that context.
            m_context = LogContextHelper.CreateProjectScope(context, "ProjectInfoUpdater", repositoryId);
            m_repositoryId = repositoryId;
            m_wsgClient = wsgClient;

            m_oldInfo = oldInfo;
            m_newInfo = newInfo;
            m_wsgProject = wsgProject;

            m_isSnapshotMissing = isSnapshotMissing;
        }

        /// <summary>
        /// Public entry point; always passes isUnitTest as false.
        /// </summary>
        public ProjectInfoUpdater(ILogContext context, string repositoryId, Repository wsgClient, PWProjectInfo oldInfo, PWProjectInfo newInfo, Project wsgProject, bool isSnapshotMissing)
            : this(context, repositoryId, wsgClient, oldInfo, newInfo, wsgProject, isSnapshotMissing, false)
        {
        }

        internal Guid WsgProjGuid => m_wsgProject.Id;

        /// <summary>
        /// Blocking wrapper that runs UpdateProjectAsync and waits on the calling thread; GetResult
        /// rethrows the first exception unwrapped rather than as an AggregateException.
        /// </summary>
        internal void UpdateProject(Guid linkedProjectId)
        {
            this.UpdateProjectAsync(linkedProjectId).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        internal async Task UpdateProjectAsync(Guid linkedProjectId)
        {
            // The snapshot state lives for the whole update and is shared by both branches; it is
            // disposed only after both have completed, even when one has failed.
            using (var snapshotState = new SyncSnapshotOldState())
            {
                await UpdateProject(linkedProjectId, snapshotState).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Builds one batch of project attribute changes, the admin-only review flag and template
        /// set edits, plus a separate batch for template deletes. The main batch runs first, then
        /// PostProcessAttributes runs deferred actions that need its responses and requests the
        /// reorder, and only then are deletes sent.
        /// </summary>
        private async Task UpdateProjectAttributes()
        {
            IMultipleRequestContext requests = GetChangedProjectAttributeRequests();
            // Deletes are kept out of the main batch so they execute only after creates and
            // updates have gone through.
            IMultipleRequestContext requestsToDelete = m_context.StartMultipleRequestScope("Requests to delete", Array.Empty<ICrudRequestMessage>());

            // Actions that must run after the main batch, because they read create responses or
            // send long value lists.
            var postRequestActions = new List<Action>(); 

            // Only an admin current user can change whether answers need review; a changed flag
            // becomes a partial update touching just that property.
            if (IsAdmin && m_oldInfo.IsAnswerReviewRequired != m_newInfo.IsAnswerReviewRequired)
            {
                m_context.Log("Client.Projects.UpdateRequest ({0}, IsAnswerReviewRequired={1})", WsgProjGuid, m_newInfo.IsAnswerReviewRequired);
                requests.Add(m_wsgClient.Projects.UpdateRequest(m_repositoryId, WsgProjGuid, new Project { IsAnswerReviewRequired = m_newInfo.IsAnswerReviewRequired }, x => new { x.IsAnswerReviewRequired }) );
            }

            // The template set is rebuilt only for admins, only when a new set exists, and only
            // when the transmittals view changed or the columns differ; testing AttributeSet for
            // null first means ColumnSetsAreEqual never gets a null new array.
            var attributeSetChanged = IsAdmin && m_newInfo.AttributeSet != null && (m_oldInfo.TransmittalsViewId != m_newInfo.TransmittalsViewId || !ColumnSetsAreEqual(m_oldInfo.AttributeSet, m_newInfo.AttributeSet));

            // Receives template ids in the order they should appear; a new template holds its
            // temporary id here until its create response arrives.
            var newAttributeOrder = new List<Guid>();
            if (attributeSetChanged && m_wsgProject.PackageItemAttributeTemplatesSets != null)
            {
                UpdateProjectAttributeSet(m_newInfo.AttributeSet, requests, requestsToDelete, newAttributeOrder, postRequestActions);
            }

            m_context.Log("Processing Attributes");
            // Executes all queued creates and updates; the response is handed to post-processing.
            var response = await requests.ExecuteAsync(m_wsgClient).ConfigureAwait(false);

            PostProcessAttributes(response, postRequestActions, newAttributeOrder);
            // Any exception from the delete batch is caught and discarded, so a failed delete does
            // not fail the update.
            try 
            {
                await requestsToDelete.ExecuteAsync(m_wsgClient).ConfigureAwait(false);
            }
            catch { }
            m_context.Log("Finished updating attributes");
        }

        /// <summary>
        /// Builds a snapshot and participant batch only when the current user may alter
        /// participants; otherwise only the empty request scope, the finish mark and the delta save
        /// run.
        /// </summary>
        private async Task UpdateProjectParticipants(Guid linkedProjectId, SyncSnapshotOldState snapshotState)
        {
            var snapshot = CanAlterParticipants ? CreateSnapshot(linkedProjectId) : null;
            // A delta is collected only when no earlier snapshot exists.
            var snapshotDelta = m_isSnapshotMissing ? new SyncSnapshotDelta() : null;
            IMultipleRequestContext requests = m_context.StartMultipleRequestScope("Update Current", Array.Empty<ICrudRequestMessage>());

            // ProcessParticipants fills the snapshot and delta, may queue the current user's own
            // update into requests, and returns the batch for everyone else.
            SaveProjectParticipantsRequest newParticipants = CanAlterParticipants ? await ProcessParticipants(linkedProjectId, snapshotState, snapshot, requests, snapshotDelta).ConfigureAwait(false) : null;

            // The snapshot save starts here and runs while the current-user request executes;
            // SaveSnapshot returns at once for a null snapshot or an already saved state.
            Task snapshotProcessor = SaveSnapshot(snapshot, snapshotState);
            await requests.ExecuteAsync(m_wsgClient).ConfigureAwait(false);

            // Awaiting the snapshot save first means it finishes before any other participant is
            // created, updated or deleted.
            if (snapshot != null && newParticipants != null)
            {
                await snapshotProcessor.ConfigureAwait(false);

                // Skips the server call when the batch holds no create, update or delete.
                if (CanAlterParticipants && newParticipants.CreateRequests.Count + newParticipants.UpdateRequests.Count + newParticipants.DeleteRequests.Count > 0)
                {
                    // Notifications are switched off for this batch before it is sent.
                    newParticipants.SendNotifications = false;

                    SaveProjectParticipantsResponse newParticipantResponse =
                        await SaveProjectParticipants(newParticipants).ConfigureAwait(false);
                    m_context.Log("Client.Operations.SaveProjectParticipantsWithPollingAsync finished (added {0}, deleted {1}, modified {2})", newParticipantResponse.CreateResponses.Count, newParticipantResponse.DeleteResponses.ToList().Count, newParticipantResponse.UpdateResponses.ToList().Count);
                }
                else
                    m_context.Log("No changed participants found");
            }

            // Marks the shared snapshot state finished whether or not any participant was sent.
            snapshotState.MarkFinished();
            if (m_isSnapshotMissing && snapshotDelta != null)
            {
                // Saving the delta is best effort: any exception is caught and discarded.
                try
                {
                    await snapshotDelta.Save(m_context.CreateScope("snapshotDelta.Save"), m_wsgClient, m_repositoryId, WsgProjGuid).ConfigureAwait(false);
                }
                catch { }
            }
        }

        /// <summary>
        /// Overridable; the default snapshot starts empty and is filled by ProcessParticipants.
        /// </summary>
        protected virtual SyncSnapshot CreateSnapshot(Guid linkedProjectId)
        {
            return SyncSnapshot.CreateEmpty(linkedProjectId);
        }

        /// <summary>
        /// Overridable; sends the participant batch through the polling operation, cancelled after
        /// 60 minutes, and converts an AggregateException with PWRFI.PreprocessAssetWiseException
        /// before throwing it on.
        /// </summary>
        protected virtual async Task<SaveProjectParticipantsResponse> SaveProjectParticipants(SaveProjectParticipantsRequest newParticipants)
        {
            CancellationTokenSource cancelToken = new CancellationTokenSource();
            // Cancel op within 1 hour
            cancelToken.CancelAfter(TimeSpan.FromMinutes(60));
            m_context.Log("Client.Operations.SaveProjectParticipantsWithPollingAsync (add {0}, delete {1}, modify {2})", newParticipants.CreateRequests.Count, newParticipants.DeleteRequests.Count, newParticipants.UpdateRequests.Count);

            try
            {
                return await m_wsgClient.Operations.SaveProjectParticipantsWithPollingAsync(m_repositoryId, newParticipants, null, null, cancelToken.Token).ConfigureAwait(false);
            }
            catch (AggregateException e)
            {
                throw PWRFI.PreprocessAssetWiseException(e);
            }
        }

        /// <summary>
        /// Starts the attribute and participant updates together; if either fails, WhenAll still
        /// waits for the other before the exception surfaces.
        /// </summary>
        private async Task UpdateProject(Guid linkedProjectId, SyncSnapshotOldState snapshotState)
        {
            await Task.WhenAll(new List<Task>
                {
                    UpdateProjectAttributes(),
                    UpdateProjectParticipants(linkedProjectId, snapshotState)
                }).ConfigureAwait(false);
        }

        /// <summary>
        /// Runs after the main attribute batch has executed. Deferred actions go first because they
        /// replace temporary ids in newAttributeOrder with real ones and send long value lists, and
        /// the reorder request reads that list afterwards.
        /// </summary>
        private void PostProcessAttributes(IEnumerable<object> response, List<Action> postRequestActions, List<Guid> newAttributeOrder)
        {
            // A null response skips all deferred work, including the reorder.
            if (response == null)
                return;

            foreach (var project in response)
            {
            }

            m_context.Log("postRequestActions x{0}", postRequestActions.Count);
            // Each action may block on GetResponseAsync().Result for a template created in the
            // batch.
            foreach (var postAction in postRequestActions)
                postAction();

            try
            {
                // Reordering is requested only when the template set was rebuilt; an exception
                // raised while starting it is logged and not rethrown.
                if (newAttributeOrder.Any())
                {
                    m_context.Log("Client.Operations.ReorderProjectSetItemAttributeTemplates");
                    var projectSetItemAttributeTemplates = Task.Run(() => m_wsgClient.Operations.ReorderProjectSetItemAttributeTemplates(m_repositoryId, newAttributeOrder));
                    projectSetItemAttributeTemplates.ConfigureAwait(false);
                }
            }
            catch (Exception e)
            {
                m_context.Log(e.ToString());
            }
        }

        /// <summary>
        /// Wraps the overridable overload in a dedicated log scope.
        /// </summary>
        private async Task SaveSnapshot(SyncSnapshot snapshot, SyncSnapshotOldState snapshotState)
        {
            await SaveSnapshot(m_context.CreateScope("SaveSnapshot"), snapshot, snapshotState).ConfigureAwait(false);
        }

        /// <summary>
        /// Overridable; does nothing for a null snapshot, a state already marked saved, or a
        /// current user who may not alter participants.
        /// </summary>
        protected virtual async Task SaveSnapshot(ILogContext context, SyncSnapshot snapshot, SyncSnapshotOldState snapshotState)
        {
            if (snapshot == null || snapshotState.IsSaved) return;

            if (CanAlterParticipants)
                await snapshot.Save(context, m_wsgClient, m_repositoryId, WsgProjGuid, snapshotState).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns an update of the value when the template already has an attribute with exactly
        /// this name, compared case-sensitively, and otherwise a create linked to the template, its
        /// set and this project; a null attribute array always yields a create.
        /// </summary>
        private ICrudRequestMessage GetCreateOrUpdateAttributeRequest(ProjectPackageItemAttributeTemplateAttribute[] projectPackageItemAttributeTemplateAttribute, string attributeName, AttributeDataType attributeDataType, string value, Guid templateAttributeId, Guid templateSetId)
        {
            if (projectPackageItemAttributeTemplateAttribute != null)
            {
                var attr = projectPackageItemAttributeTemplateAttribute.FirstOrDefault(t => t.Name == attributeName);

                if (attr != null)
                {
                    return m_wsgClient.ProjectSetItemAttributeTemplateAttributes.UpdateRequest(m_repositoryId, attr.Id, new ProjectPackageItemAttributeTemplateAttribute { Value = value }, x => x.Value);
                }
            }

            return m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, attributeName, attributeDataType, value, templateAttributeId, templateSetId, WsgProjGuid);
        }

        /// <summary>
        /// Maps each file association to the file system attribute type of the same name; any value
        /// other than the four listed throws.
        /// </summary>
        private static FileSystemAttributeType GetFileSystemAttribute(AttributeFileAssociation attributeFileAssociation)
        {
            switch (attributeFileAssociation)
            {
                case AttributeFileAssociation.None:
                    return FileSystemAttributeType.None;

                case AttributeFileAssociation.FileName:
                    return FileSystemAttributeType.FileName;

                case AttributeFileAssociation.FileSize:
                    return FileSystemAttributeType.FileSize;

                case AttributeFileAssociation.UploadTime:
                    return FileSystemAttributeType.UploadTime;

                default:
                    throw new Exception("Unknown attribute file association");
            }

        }

        /// <summary>
        /// Computes participant changes from the new user list against the old one, matching users
        /// by email with PortalEmail preferred when set. Creates, updates and deletes go into the
        /// returned batch, while a change to the current user is queued into requests as a separate
        /// partial update. Expects a non-null snapshot, and a non-null snapshotDelta when
        /// m_isSnapshotMissing is set.
        /// </summary>
        private async Task<SaveProjectParticipantsRequest> ProcessParticipants(Guid linkedProjectId, SyncSnapshotOldState snapshotState, SyncSnapshot snapshot, IMultipleRequestContext requests, SyncSnapshotDelta snapshotDelta)
        {
            {
                PWTrInternalPerson updatedCurrentParticipant = null;
                var createOrUpdateRequest = new SaveProjectParticipantsRequest();
                {
                    // Every participant entry is copied into the snapshot as is.
                    if (m_newInfo.InternalParticipants?.Participants != null)
                    {
                        foreach (var participant in m_newInfo.InternalParticipants.Participants)
                        {
                            snapshot.AddParticipant(participant);
                        }
                    }

                    // Case-insensitive set of emails still present in the new list; old users
                    // missing from it are deleted later.
                    var emailsToKeep = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                    foreach (var newParticipant in m_newInfo.InternalParticipants?.Users ?? Array.Empty<PWTrInternalPerson>())
                    {
                        // Users without an email are not kept, not snapshotted and not changed.
                        if (string.IsNullOrEmpty(newParticipant.Email))
                            continue;
                        // A user without the view-package right counts as a gateway user: it is
                        // never created, and it is deleted if it already exists.
                        var isGatewayUser = !newParticipant.IsRightViewPackage;

                        // PortalEmail wins when present; with Email a@x and PortalEmail b@y the
                        // key is b@y, which is both kept and used to find the old entry.
                        var email = string.IsNullOrEmpty(newParticipant.PortalEmail) ? newParticipant.Email : newParticipant.PortalEmail;
                        emailsToKeep.Add(email);
                        snapshot.AddUser(newParticipant);

                        // An empty Id means the user is not yet a participant and needs a create.
                        if (newParticipant.Id == Guid.Empty)
                        {
                            InternalUserPermissions updatedNewParticipant = newParticipant;

                            // A non-admin current user passes the new user's rights through
                            // CurrentUser.Intersect, so the create uses the rights in
                            // updatedNewParticipant rather than those requested.
                            var needsUpdate = IsAdmin || CurrentUser == null;
                            if (!IsAdmin && CurrentUser != null)
                            {
                                CurrentUser.Intersect(ref updatedNewParticipant);
                                needsUpdate = true;
                            }
                            if (needsUpdate && !isGatewayUser)
                            {
                                // The create uses the plain Email, not PortalEmail, and maps
                                // IsAdmin to the ProjectManager role.
                                createOrUpdateRequest.AddCreateRequest(
                                    newParticipant.Email, 
                                    updatedNewParticipant.IsRightPublishTransmittal, 
                                    updatedNewParticipant.IsRightReceiveSubmittal, 
                                    updatedNewParticipant.IsRightViewPackage, 
                                    updatedNewParticipant.IsRightReviewAnswer, 
                                    updatedNewParticipant.IsAdmin ? ProjectParticipantRole.ProjectManager : ProjectParticipantRole.TeamMember,
                                    newParticipant.RoleTitle);

                                // Delta keys are lower-cased emails.
                                if (m_isSnapshotMissing)
                                    snapshotDelta.ParticipantsAdded.Add(newParticipant.Email.ToLower(), new UserPermissionsWithMembership(linkedProjectId, newParticipant));
                            }
                        }
                        else
                        {
                            // For an existing participant, the old entry is looked up by the
                            // chosen email key ignoring case; when none is found, no change is
                            // sent.
                            var oldParticipant = m_oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, email, StringComparison.InvariantCultureIgnoreCase));

                            if (oldParticipant != null)
                            {
                                // A non-admin may not change anyone's admin flag; this throws and
                                // aborts the whole participant update.
                                if (!IsAdmin && (oldParticipant.IsAdmin != newParticipant.IsAdmin))
                                    throw new Exception(Properties.Resources.Error_CannotRevokeAdminPermissions);

                                // An existing user who lost the view-package right is deleted
                                // rather than updated.
                                if (isGatewayUser)
                                {
                                    createOrUpdateRequest.AddDeleteRequest(newParticipant.Id);
                                    if (m_isSnapshotMissing)
                                        snapshotDelta.ParticipantsDeleted.Add(newParticipant.Email.ToLower());
                                }
                                else if (oldParticipant.IsRightPublishTransmittal != newParticipant.IsRightPublishTransmittal || oldParticipant.IsRightReceiveSubmittal != newParticipant.IsRightReceiveSubmittal || oldParticipant.IsRightViewPackage != newParticipant.IsRightViewPackage || oldParticipant.IsRightReviewAnswer != newParticipant.IsRightReviewAnswer || (IsAdmin && oldParticipant.IsAdmin != newParticipant.IsAdmin) ||oldParticipant.RoleTitle!= newParticipant.RoleTitle)
                                {
                                    // Reached only when a right, the role title or, for admins,
                                    // the admin flag changed; the current user's own change is
                                    // held back and sent separately after the loop.
                                    if (newParticipant.Email.Equals(m_oldInfo.CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        updatedCurrentParticipant = newParticipant; // This is the current user
                                    }
                                    else
                                    {
                                        // Role is ProjectManager only when the new entry is admin
                                        // and either the current user is admin or the user already
                                        // was; for example, a non-admin editing an admin who stays
                                        // admin keeps ProjectManager.
                                        createOrUpdateRequest.AddUpdateRequest(new ProjectParticipant
                                        {
                                            Id = newParticipant.Id,
                                            CanIssue = newParticipant.IsRightPublishTransmittal,
                                            CanReview = newParticipant.IsRightViewPackage,
                                            CanReceive = newParticipant.IsRightReceiveSubmittal,
                                            CanReviewAnswer = newParticipant.IsRightReviewAnswer,
                                            RoleTitle = newParticipant.RoleTitle,
                                            Role = (IsAdmin || oldParticipant.IsAdmin) && newParticipant.IsAdmin ? ProjectParticipantRole.ProjectManager : ProjectParticipantRole.TeamMember
                                        });
                                        if (m_isSnapshotMissing)
                                            snapshotDelta.AddUpdatedParticipant(newParticipant.Email.ToLower(), new UserPermissionsWithMembership(linkedProjectId, newParticipant), new UserPermissionsWithMembership(linkedProjectId, oldParticipant));
                                    }
                                }
                            }
                        }
                    }

                    // Deletes old users that are not kept; the loop exits at once when the current
                    // user lacks removal rights.
                    foreach (var oldParticipant in m_oldInfo.InternalParticipants.Users)
                    {
                        if (!CanRemoveParticipants)
                            break;
                        if (string.IsNullOrEmpty(oldParticipant.Email))
                            continue;
                        // Old users are checked by Email against the case-insensitive keep set; an
                        // old entry with an empty Id has nothing to delete.
                        if (!emailsToKeep.Contains(oldParticipant.Email) && !(oldParticipant.Id == Guid.Empty))
                        {
                            createOrUpdateRequest.AddDeleteRequest(oldParticipant.Id);
                            if (m_isSnapshotMissing)
                                snapshotDelta.ParticipantsDeleted.Add(oldParticipant.Email.ToLower());
                        }
                    }

                    // Sends the current user's own change on its own, as a partial update of only
                    // the listed properties.
                    if (updatedCurrentParticipant != null && CanAlterParticipants)
                    {
                        // When the current user is losing the publish right, the snapshot is saved
                        // before this update is queued; the later top-level save returns early if
                        // the state reports it saved.
                        if (!updatedCurrentParticipant.IsRightPublishTransmittal)
                            await SaveSnapshot(snapshot, snapshotState).ConfigureAwait(false);

                        requests.Add(m_wsgClient.ProjectParticipants.UpdateRequest(m_repositoryId, updatedCurrentParticipant.Id, new ProjectParticipant
                        {
                            CanIssue = updatedCurrentParticipant.IsRightPublishTransmittal,
                            CanReview = updatedCurrentParticipant.IsRightViewPackage,
                            CanReceive = updatedCurrentParticipant.IsRightReceiveSubmittal,
                            CanReviewAnswer = updatedCurrentParticipant.IsRightReviewAnswer,
                            RoleTitle = updatedCurrentParticipant.RoleTitle,
                            Role = updatedCurrentParticipant.IsAdmin ? ProjectParticipantRole.ProjectManager : ProjectParticipantRole.TeamMember
                        },
                            x => new
                            {
                                x.CanIssue, x.CanReview, x.CanReceive, x.CanReviewAnswer, x.RoleTitle, x.Role
                            }));

                        if (m_isSnapshotMissing)
                        {
                            // The old entry is found by case-insensitive email so the delta
                            // records both the before and after permissions.
                            var oldUser =
                                m_oldInfo.InternalParticipants.Users.FirstOrDefault(u =>
                                    string.Equals(u.Email, updatedCurrentParticipant.Email.ToLower(), StringComparison.InvariantCultureIgnoreCase));

                            snapshotDelta.AddUpdatedParticipant(updatedCurrentParticipant.Email.ToLower(), new UserPermissionsWithMembership(linkedProjectId, updatedCurrentParticipant), new UserPermissionsWithMembership(linkedProjectId, oldUser));
                        }
                    }
                }
                return createOrUpdateRequest;
            }
        }

        /// <summary>
        /// Syncs an existing template with one attribute: four metadata attributes for its table
        /// id, field id, field name and attribute name, the file association attribute, and then
        /// the template's value list and required flag.
        /// </summary>
        private void UpdateProjectAttribute(Guid templateSetId, TransmittalPWAttribute pwAttribute, ProjectSetItemAttributeTemplate projectSetItemAttributeTemplate, bool isRequired, ICollection<PredefinedValue> valueList,
            IMultipleRequestContext requests, List<Action> postRequestActions)
        {
            var projectSetItemAttrTemplGuid = projectSetItemAttributeTemplate.Id;

            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.TableId", AttributeDataType.Integer, pwAttribute.TableId.ToString(), projectSetItemAttrTemplGuid, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.FieldId", AttributeDataType.Integer, pwAttribute.FieldId.ToString(), projectSetItemAttrTemplGuid, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.FieldName", AttributeDataType.String, pwAttribute.FieldName, projectSetItemAttrTemplGuid, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "PWAttribute", AttributeDataType.String, pwAttribute.Name, projectSetItemAttrTemplGuid, templateSetId));

            // Without a file association, any association attribute left on the template is
            // deleted.
            if (pwAttribute.FileSystemAssociation != AttributeFileAssociation.None)
            {
                var type = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, typeof(FileSystemAttributeType).Name, AttributeDataType.Integer, ((int)type).ToString(), projectSetItemAttrTemplGuid, templateSetId));
            }
            else
            {
                var attr = projectSetItemAttributeTemplate.Attributes?.FirstOrDefault(t => t.Name == typeof(FileSystemAttributeType).Name);

                if (attr != null)
                {
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.DeleteRequest(m_repositoryId, attr.Id));
                }
            }
            // Partial update touching only PredefinedValues and IsValueRequired; a null valueList
            // is sent as is.
            ISingleItemRequestMessage<ProjectSetItemAttributeTemplate> updateRequest =
                m_wsgClient.ProjectSetItemAttributeTemplates.UpdateRequest(m_repositoryId, projectSetItemAttrTemplGuid,
                    new ProjectSetItemAttributeTemplate { PredefinedValues = valueList, IsValueRequired = isRequired },
                    attr => new { attr.PredefinedValues, attr.IsValueRequired });

            // A long list goes into its own nested scope, executed by a deferred action after the
            // main batch; 40 values are sent later, 10 go in the batch.
            if (valueList != null && valueList.Count > LargeValueListMinCount)
            {
                var innerScope = requests.StartMultipleRequestScope("Update value list", Array.Empty<ICrudRequestMessage>());
                innerScope.Add(updateRequest);
                postRequestActions.Add(() => innerScope.Execute(m_wsgClient));
            }
            else
            {
                requests.Add(updateRequest);
            }
        }

        /// <summary>
        /// Rebuilds the transmittal document property template set to match attributeSet. Existing
        /// templates matched by lowercase name are updated, missing ones are created, and unmatched
        /// ones are deleted through requestsToDelete. newOrder gets ids in attributeSet order, with
        /// leftover templates appended after them.
        /// </summary>
        private void UpdateProjectAttributeSet(
            TransmittalPWAttribute[] attributeSet,
            IMultipleRequestContext requests, IMultipleRequestContext requestsToDelete,
            List<Guid> newOrder,
            List<Action> postRequestActions)
        {
            // SingleOrDefault throws if more than one set has this type; when no such set exists,
            // nothing is changed.
            ProjectPackageItemAttributeTemplatesSet projectPackageItemAttributeTemplatesSet = m_wsgProject.PackageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.TransmittalDocumentPropertyTemplateSet);
            if (projectPackageItemAttributeTemplatesSet == null)
                return;

            // Existing templates keyed by lowercase name; entries still present after the loop are
            // the ones to delete.
            var currentTemplates = new Dictionary<string, ProjectSetItemAttributeTemplate>();
            // Lowercase names already handled; a repeated attribute name in any letter case is
            // skipped after its first occurrence.
            var processed = new HashSet<string>();

            foreach (var template in projectPackageItemAttributeTemplatesSet.ItemAttributeTemplates)
            {
                currentTemplates.Add(template.Name.ToLower(), template);
            }

            foreach (var pwAttribute in attributeSet)
            {
                var nameToCompare = pwAttribute.Name.ToLower();
                if (processed.Contains(nameToCompare))
                    continue;
                processed.Add(nameToCompare);

                IList<PredefinedValue> valueList = null;

                if (pwAttribute.ValueList != null)
                {
                    // Entries with a duplicate Value are dropped, keeping the first; A/x, A/y, B/z
                    // becomes A/x, B/z.
                    valueList = pwAttribute.ValueList.GroupBy(x => x.Value).Select(g => g.First()).Select(v => new PredefinedValue
                    {
                        Value = v.Value,
                        Description = v.Description
                    }).ToList();
                }

                requests.MarkMilestone();
                if (currentTemplates.TryGetValue(nameToCompare, out var template))
                {
                    // A matched template keeps its place in the order; it is rewritten only when
                    // FieldId is positive, and removing it from the dictionary spares it from
                    // deletion.
                    newOrder.Add(template.Id);

                    if (pwAttribute.FieldId > 0)
                    {
                        UpdateProjectAttribute(projectPackageItemAttributeTemplatesSet.Id, pwAttribute, template, pwAttribute.IsRequired, valueList, requests, postRequestActions);
                    }

                    currentTemplates.Remove(nameToCompare);
                }
                else
                {
                    // For a new template the file association wins over the column data type:
                    // FileSize maps to FileSize, UploadTime to DateTime, and anything else falls
                    // back to DataType, with String as the default.
                    AttributeDataType type;
                    switch (pwAttribute.FileSystemAssociation)
                    {
                        case AttributeFileAssociation.FileSize:
                            type = AttributeDataType.FileSize;
                            break;

                        case AttributeFileAssociation.UploadTime:
                            type = AttributeDataType.DateTime;
                            break;

                        default:
                            switch (pwAttribute.DataType)
                            {
                                case PWViewColumnDataType.DateTime:
                                    type = AttributeDataType.DateTime;
                                    break;
                                case PWViewColumnDataType.Boolean:
                                    type = AttributeDataType.Boolean;
                                    break;
                                case PWViewColumnDataType.Decimal:
                                    type = AttributeDataType.Double;
                                    break;
                                case PWViewColumnDataType.Integer:
                                    type = AttributeDataType.Integer;
                                    break;
                                case PWViewColumnDataType.IntegerSizeInBytes:
                                    type = AttributeDataType.FileSize;
                                    break;
                                default:
                                    type = AttributeDataType.String;
                                    break;
                            }
                            break;
                    }

                    IList<PredefinedValue> postponedValues = null;

                    // A long list is left out of the create and set on the new template by a
                    // deferred update once its real id is known.
                    if (valueList != null && valueList.Count > LargeValueListMinCount)
                    {
                        postponedValues = valueList;
                        valueList = null;
                    }

                    var request = m_wsgClient.ProjectSetItemAttributeTemplates.CreateRequest(m_repositoryId, pwAttribute.Name, type, GetFileSystemAttribute(pwAttribute.FileSystemAssociation), pwAttribute.IsRequired, false, valueList, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid);
                    requests.Add(request);
                    if (postponedValues != null)
                    {
                        postRequestActions.Add(
                            () =>
                            {
                                m_wsgClient.ProjectSetItemAttributeTemplates.Update(m_repositoryId,
                                    request.GetResponseAsync().Result.Id,
                                    new ProjectSetItemAttributeTemplate { PredefinedValues = postponedValues },
                                    attr => new { attr.PredefinedValues });
                            });
                    }

                    // Remember the slot index so the deferred action overwrites exactly this
                    // entry.
                    var idx = newOrder.Count;
                    newOrder.Add(request.TemporaryId); // It will be replaced when it is created

                    // The metadata attributes reference the not-yet-created template by its
                    // temporary id.
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.TableId", AttributeDataType.Integer, pwAttribute.TableId.ToString(), request.TemporaryId, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.FieldId", AttributeDataType.Integer, pwAttribute.FieldId.ToString(), request.TemporaryId, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.FieldName", AttributeDataType.String, pwAttribute.FieldName, request.TemporaryId, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "PWAttribute", AttributeDataType.String, pwAttribute.Name, request.TemporaryId, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid));

                    postRequestActions.Add(() => newOrder[idx] = request.GetResponseAsync().Result.Id);

                    if (pwAttribute.FileSystemAssociation != AttributeFileAssociation.None)
                    {
                        var fileSystemAttributeType = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                        requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, typeof(FileSystemAttributeType).Name, AttributeDataType.Integer, ((int)fileSystemAttributeType).ToString(), request.TemporaryId, projectPackageItemAttributeTemplatesSet.Id, WsgProjGuid));
                    }
                }
            }

            // Templates not named in attributeSet are appended to the order and queued in the
            // separate delete batch.
            foreach (var kp in currentTemplates)
            {
                Guid attrTemplGuid = kp.Value.Id;
                newOrder.Add(attrTemplGuid);
                requestsToDelete.Add(m_wsgClient.ProjectSetItemAttributeTemplates.DeleteRequest(m_repositoryId, attrTemplGuid));
            }
        }

        /// <summary>
        /// The current user is the old-list entry whose email matches CurrentUserEmail, ignoring
        /// case under the current culture; the lookup runs once and its result, even null, is
        /// cached through m_isCurrentUserSet.
        /// </summary>
        private PWTrInternalPerson CurrentUser
        {
            get
            {
                if (!m_isCurrentUserSet)
                {
                    if (m_oldInfo.InternalParticipants?.Users != null)
                        m_currentUser = m_oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, m_oldInfo.CurrentUserEmail, StringComparison.CurrentCultureIgnoreCase));
                    m_isCurrentUserSet = true;
                }
                return m_currentUser;
            }
        }

        private PWTrInternalPerson m_currentUser;
        private bool m_isCurrentUserSet;

        /// <summary>
        /// False when there is no current user.
        /// </summary>
        private bool IsAdmin => CurrentUser?.IsAdmin == true;

        /// <summary>
        /// Needs a current user who is admin or has the publish or review-answer right.
        /// </summary>
        private bool CanAlterParticipants => CurrentUser != null && (CurrentUser.IsAdmin || CurrentUser.IsRightPublishTransmittal || CurrentUser.IsRightReviewAnswer);

        /// <summary>
        /// Removal uses a different set of rights: admin, publish or receive-submittal.
        /// </summary>
        private bool CanRemoveParticipants => CurrentUser != null && (CurrentUser.IsAdmin || CurrentUser.IsRightPublishTransmittal || CurrentUser.IsRightReceiveSubmittal);

        /// <summary>
        /// Compares attributes position by position, so a reordering counts as a change. FieldName
        /// must match, Name is compared only when FieldName is null, and IsRequired and value lists
        /// must match. A null old array equals only a null new array; the caller passes a non-null
        /// new array.
        /// </summary>
        private static bool ColumnSetsAreEqual(TransmittalPWAttribute[] oldAttributes, TransmittalPWAttribute[] newAttributes)
        {
            if (oldAttributes == null)
                return newAttributes == null;
            if (oldAttributes.Length != newAttributes.Length)
                return false;

            for (int i = 0; i < oldAttributes.Length; ++i)
            {
                if (oldAttributes[i].FieldName != newAttributes[i].FieldName) 
                    return false;
                if (oldAttributes[i].FieldName == null && oldAttributes[i].Name != newAttributes[i].Name) 
                    return false;
                if (oldAttributes[i].IsRequired != newAttributes[i].IsRequired) 
                    return false;

                // Null and empty value lists both count as size zero.
                var oldListSize = oldAttributes[i].ValueList == null ? 0 : oldAttributes[i].ValueList.Count;
                var newListSize = newAttributes[i].ValueList == null ? 0 : newAttributes[i].ValueList.Count;
                if (oldListSize != newListSize) 
                    return false;
                if (oldAttributes[i].ValueList != null && newAttributes[i].ValueList != null)
                {
                    // Both lists are sorted by "Value=Description" before pairing, so order inside
                    // a value list does not matter; {x=1, y=2} equals {y=2, x=1}.
                    var oldList = oldAttributes[i].ValueList.OrderBy(s => $"{s.Value}={s.Description}");
                    var newList = newAttributes[i].ValueList.OrderBy(s => $"{s.Value}={s.Description}");

                    if (oldList.Zip(newList, (a, b) => a.Value == b.Value && a.Description == b.Description).Any(a => a == false)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Turns the changed attribute list into requests in one splittable scope: an attribute
        /// whose exact name already exists on the project gets a value update, otherwise a create.
        /// An empty list still returns the empty scope.
        /// </summary>
        private IMultipleRequestContext GetChangedProjectAttributeRequests()
        {
            var changedProjectAttributes = CollectChangedProjectAttributes();
            var projectAttributesScope = m_context.StartMultipleRequestScope("ProjectAttributes", Array.Empty<ICrudRequestMessage>());
            projectAttributesScope.SetCanSplit(110);

            if (changedProjectAttributes.Count > 0)
            {
                m_context.Log("{0} project attributes to add/modify", changedProjectAttributes.Count);
                var updatedProject = m_wsgProject;

                var updatedProjectAttributes = updatedProject.Attributes;

                foreach (var attr in changedProjectAttributes)
                {
                    // SingleOrDefault throws if two project attributes share the name.
                    var projectAttribute = updatedProjectAttributes.SingleOrDefault(x => x.Name == attr.Name);
                    if (projectAttribute != null)
                    {
                        projectAttributesScope.Add(m_wsgClient.ProjectAttributes.UpdateRequest(m_repositoryId, projectAttribute.Id, new ProjectAttribute { Value = attr.Value}, x => x.Value));
                    }
                    else
                    {
                        projectAttributesScope.Add(m_wsgClient.ProjectAttributes.CreateRequest(m_repositoryId, attr.Name, attr.DataType, attr.Value, WsgProjGuid));
                    }
                }
            }

            return projectAttributesScope;
        }

        /// <summary>
        /// Lists project attributes whose values differ between old and new. ProjectWise uri, path,
        /// name and linked id are compared for every user; the rest are compared only for admins.
        /// </summary>
        private List<Attribute> CollectChangedProjectAttributes()
        {
            var changedProjectAttributes = new List<Attribute>();

            if (m_oldInfo.ProjectWiseUri != m_newInfo.ProjectWiseUri)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.ProjectWiseUri) { Name = "PW_PROJ_URI" });
            }

            if (m_oldInfo.ProjectWisePath != m_newInfo.ProjectWisePath)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.ProjectWisePath) { Name = "PW_PROJ_PATH" });
            }

            if (m_oldInfo.ProjectWiseName != m_newInfo.ProjectWiseName)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.ProjectWiseName) { Name = "PW_PROJ_NAME" });
            }

            if (m_oldInfo.LinkedProjectID != m_newInfo.LinkedProjectID)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.LinkedProjectID.ToString()) { Name = "PW_PROJ_ID" });
            }

            // Non-admins stop here.
            if (!IsAdmin)
                return changedProjectAttributes;

            // A null new rule set leaves the stored rules alone; a rule set counts as changed when
            // the old one is null or not Equals the new one.
            if (null != m_newInfo.TransmittalNumberingRules)
            {
                if (null == m_oldInfo.TransmittalNumberingRules || !m_oldInfo.TransmittalNumberingRules.Equals(m_newInfo.TransmittalNumberingRules))
                    changedProjectAttributes.AddRange(MakeNumberingAttributes(m_newInfo.TransmittalNumberingRules, true));
            }

            if (null != m_newInfo.SubmittalNumberingRules)
            {
                if (null == m_oldInfo.SubmittalNumberingRules || !m_oldInfo.SubmittalNumberingRules.Equals(m_newInfo.SubmittalNumberingRules))
                    changedProjectAttributes.AddRange(MakeNumberingAttributes(m_newInfo.SubmittalNumberingRules, false));
            }

            if (m_oldInfo.TransmittalsViewId != m_newInfo.TransmittalsViewId)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.TransmittalsViewId) { Name = "TrViewId" });
            }

            if (m_oldInfo.TransmittalsViewName != m_newInfo.TransmittalsViewName)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.TransmittalsViewName) { Name = "TrViewName" });
            }

            if (m_oldInfo.LockSubmittalDocuments != m_newInfo.LockSubmittalDocuments)
            {
                changedProjectAttributes.Add(new Attribute(m_newInfo.LockSubmittalDocuments) { Name = "LockSubmittalDocuments" });
            }

            // Storage is written in its PWDataStorage string form.
            if (m_newInfo.IncomingDataStorage != null)
            {
                if (m_oldInfo.IncomingDataStorage == null || !m_oldInfo.IncomingDataStorage.Equals(m_newInfo.IncomingDataStorage))
                {
                    changedProjectAttributes.Add(new Attribute(PWDataStorage.GetString(m_newInfo.IncomingDataStorage)) { Name = "PW_PROJ_STORAGE" });
                }
            }

            return changedProjectAttributes;
        }

        /// <summary>
        /// Builds the prefix and width attributes, named with Tr for transmittals or Sm for
        /// submittals, such as TrNumPrefix and TrNumWidth.
        /// </summary>
        private static IEnumerable<Attribute> MakeNumberingAttributes(NumberingRules rule, bool isTransmittal)
        {
            var s = isTransmittal ? "Tr" : "Sm";
            return new Attribute[]
            {
               new Attribute(rule.Prefix)
               {
                   Name = s + "NumPrefix"
               },
               new Attribute(rule.Width)
               {
                   Name = s + "NumWidth"
               }
            };
        }
    }
}
