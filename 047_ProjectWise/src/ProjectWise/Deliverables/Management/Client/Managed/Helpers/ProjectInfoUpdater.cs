/*
 * Pushes the differences between an old and a new project description to a WSG repository: plain
 * project attributes, the default attribute template set that defines the transmittal columns, and
 * the project participants. UpdateProjectAsync opens a SyncSnapshotOldState and runs the attribute
 * branch and the participant branch concurrently, both sharing that state and the lazily found
 * current user. The attribute branch builds one batch of create and update requests and executes
 * it. It then runs post-request actions that need server-assigned ids, reorders templates and
 * finally executes a separate delete batch. The participant branch diffs users by email into a
 * SaveProjectParticipantsRequest, saves a sync snapshot, then submits the request through a
 * polling operation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BRIRIBEX.Model.Enum;
using BRIRIBEX.Model.Logging;
using BTSTypes;
using BTSTypes.Operations;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using WSGSharp;
using Attribute = BTSTypes.Attribute;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Every permission decision is taken from the current user as found in the old info, never
    /// from the new info.
    /// </summary>
    internal class ProjectInfoUpdater
    {
        /// <summary>
        /// Project-scoped log context; every request batch in this class is started from it, so all
        /// requests are logged under this scope.
        /// </summary>
        private readonly ILogContext m_context;
        private readonly string m_repositoryId;
        private readonly Repository m_wsgClient;
        private readonly PWProjectInfo m_oldInfo;
        private readonly PWProjectInfo m_newInfo;
        private readonly Project m_wsgProject;
        /// <summary>
        /// When true, participant adds, deletes and updates are also recorded in a
        /// SyncSnapshotDelta, which is saved after the participant save.
        /// </summary>
        private readonly bool m_isSnapshotMissing;

        /// <summary>
        /// Value lists longer than this are not sent inside the main batch: 25 values travel in the
        /// batch, 26 values are deferred to a post-request action.
        /// </summary>
        private static int LargeValueListMinCount = 25;

        /// <summary>
        /// Cached result of the CurrentUser lookup; m_isCurrentUserSet tells "not looked up yet"
        /// apart from "looked up and not found", so a null user is not searched for again.
        /// </summary>
        private PWTrInternalPerson m_currentUser;
        private bool m_isCurrentUserSet;

        /// <summary>
        /// Validates the arguments, then keeps them for the whole update; the old and new infos are
        /// read many times by both branches and must not be swapped for other instances.
        /// </summary>
        protected internal ProjectInfoUpdater(ILogContext context,
                                     string repositoryId,
                                     Repository wsgClient,
                                     PWProjectInfo oldInfo,
                                     PWProjectInfo newInfo,
                                     Project wsgProject,
                                     bool isSnapshotMissing,
                                     bool isUnitTest)
        {
            if (context == null)
                throw new ArgumentNullException("context");

            if (repositoryId == null)
                throw new ArgumentNullException("repositoryId");

            if (!isUnitTest && wsgProject == null)
                throw new ArgumentNullException("wsgProject");

            if (oldInfo == null)
                throw new ArgumentNullException("oldInfo");

            if (newInfo == null)
                throw new ArgumentNullException("newInfo");

            if (wsgProject == null)
                throw new ArgumentNullException("newInfo");

            // Every later log line and request scope hangs under this "ProjectInfoUpdater" scope
            // for the repository.
            m_context = LogContextHelper.CreateProjectScope(context, "ProjectInfoUpdater", repositoryId);

            m_repositoryId = repositoryId;
            m_wsgClient = wsgClient;
            m_oldInfo = oldInfo;
            m_newInfo = newInfo;
            m_wsgProject = wsgProject;

            m_isSnapshotMissing = isSnapshotMissing;
        }

        /// <summary>
        /// Public entry point; it forwards with isUnitTest set to false.
        /// </summary>
        public ProjectInfoUpdater(ILogContext context,
                                     string repositoryId,
                                     Repository wsgClient,
                                     PWProjectInfo oldInfo,
                                     PWProjectInfo newInfo,
                                     Project wsgProject,
                                     bool isSnapshotMissing)
            : this(context, repositoryId, wsgClient, oldInfo, newInfo, wsgProject, isSnapshotMissing, false)
        {
        }

        /// <summary>
        /// Used as the owning project id in every create request and in every snapshot and delta
        /// save.
        /// </summary>
        internal Guid WsgProjGuid
        {
            get { return m_wsgProject.Id; }
        }

        /// <summary>
        /// Blocks the calling thread until both update branches finish; GetResult rethrows the
        /// first failure directly rather than wrapped in an AggregateException.
        /// </summary>
        internal void UpdateProject()
        {
            UpdateProjectAsync().ConfigureAwait(false).GetAwaiter().GetResult();
        }

        internal async Task UpdateProjectAsync()
        {
            // The old-state object is disposed only after both branches have completed, because
            // each of them reads or marks it.
            using (var oldState = new SyncSnapshotOldState())
            {
                await UpdateProject(oldState).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Order matters here: the batch executes first, then post actions swap temporary ids for
        /// real ones and run deferred value lists, then the reorder starts, and only then do
        /// template deletions run.
        /// </summary>
        private async Task UpdateProjectAttributes()
        {
            var requests = GetChangedProjectAttributeRequests();
            // Deletions go into their own scope so they run after the main batch and its post
            // actions; removing templates earlier could race with creates and updates in the same
            // set.
            var requestsToDelete = m_context.StartMultipleRequestScope("Requests to delete");
            var postRequestActions = new List<Action>();
            // Only an admin may change IsAnswerReviewRequired, and the update names just that one
            // property, so the rest of the project is left as is.
            if (IsAdmin && m_oldInfo.IsAnswerReviewRequired != m_newInfo.IsAnswerReviewRequired)
            {
                m_context.Log("Client.Projects.UpdateRequest ({0}, IsAnswerReviewRequired={1})", WsgProjGuid, m_newInfo.IsAnswerReviewRequired);

                requests.Add(m_wsgClient.Projects.UpdateRequest(m_repositoryId,
                                                                WsgProjGuid,
                                                                new Project {IsAnswerReviewRequired = m_newInfo.IsAnswerReviewRequired},
                                                                x => new {x.IsAnswerReviewRequired}));
            }

            // The template set is rewritten only for an admin, only when a new attribute set
            // exists, and only if the view id changed or ColumnSetsAreEqual reports a difference.
            bool updateProjectDefaultView = IsAdmin &&
                                            m_newInfo.AttributeSet != null &&
                                            (m_oldInfo.TransmittalsViewId != m_newInfo.TransmittalsViewId ||
                                             !ColumnSetsAreEqual(m_oldInfo.AttributeSet, m_newInfo.AttributeSet));

            // Collects template ids in the wanted display order; new templates enter with
            // temporary ids that post-request actions replace after execution.
            var newOrder = new List<Guid>();
            if (updateProjectDefaultView && m_wsgProject.PackageItemAttributeTemplatesSets != null)
                UpdateProjectAttributeSet(m_newInfo.AttributeSet, requests, requestsToDelete, newOrder, postRequestActions);

            m_context.Log("Processing Attributes");

            // A null response makes PostProcessAttributes return at once, so no post actions and
            // no reorder happen.
            IEnumerable<object> response = await requests.ExecuteAsync(m_wsgClient).ConfigureAwait(false);

            PostProcessAttributes(response, postRequestActions, newOrder);

            // Any exception from the delete batch is discarded, so failed template deletions never
            // fail the attribute update.
            try
            {
                await requestsToDelete.ExecuteAsync(m_wsgClient).ConfigureAwait(false);
            }
            catch
            {
            }

            m_context.Log("Finished updating attributes");
        }

        /// <summary>
        /// Returns without changing participants when the current user lacks admin, publish or
        /// review-answer rights, though the "Update Current" batch is still executed and the old
        /// state still marked finished.
        /// </summary>
        private async Task UpdateProjectParticipants(SyncSnapshotOldState snapshotState)
        {
            // Snapshot and update request are created together under the same condition, so later
            // both are null or both are set.
            var snapshot = CanAlterParticipants ? CreateSnapshot() : null;
            // The delta exists only when no stored snapshot exists; every later delta write checks
            // m_isSnapshotMissing before touching it.
            var snapshotDelta = m_isSnapshotMissing ? new SyncSnapshotDelta() : null;

            IMultipleRequestContext requests = m_context.StartMultipleRequestScope("Update Current");

            // ProcessParticipants fills the snapshot, may add the current user's own update to the
            // requests batch, and may save the snapshot early.
            BTSTypes.Operations.SaveProjectParticipantsRequest updateRequest = CanAlterParticipants
                                                                    ? await ProcessParticipants(snapshotState, snapshot, requests, snapshotDelta).ConfigureAwait(false)
                                                                    : null;

            // The snapshot save starts before the batch executes and runs alongside it; with a
            // null snapshot or an already saved state it completes without work.
            Task saveSnapshotTask = SaveSnapshot(snapshot, snapshotState);
            await requests.ExecuteAsync(m_wsgClient).ConfigureAwait(false);

            // This block is entered exactly when CanAlterParticipants held at the start; only then
            // is the snapshot task awaited before the participant save.
            if (snapshot != null && updateRequest != null)
            {
                await saveSnapshotTask.ConfigureAwait(false);

                // Skips the remote operation when no create, update or delete was collected, and
                // logs that nothing changed.
                if (CanAlterParticipants && updateRequest.CreateRequests.Count + updateRequest.UpdateRequests.Count + updateRequest.DeleteRequests.Count > 0)
                {
                    // Participant changes made by this sync go out without notifications.
                    updateRequest.SendNotifications = false;
                    SaveProjectParticipantsResponse response = await SaveProjectParticipants(updateRequest).ConfigureAwait(false);
                    m_context.Log("Client.Operations.SaveProjectParticipantsWithPollingAsync finished (added {0}, deleted {1}, modified {2})",
                                  response.CreateResponses.Count, response.DeleteResponses.ToList().Count, response.UpdateResponses.ToList().Count);
                }
                else
                {
                    m_context.Log("No changed participants found");
                }
            }

            // Marks the shared old state finished once the participant work is done, whether or
            // not anything was saved.
            snapshotState.MarkFinished();

            // The delta is saved only after the participant save returned; any exception from this
            // save is discarded.
            if (m_isSnapshotMissing && snapshotDelta != null)
            {
                try
                {
                    snapshotDelta.Save(m_context.CreateScope("snapshotDelta.Save"), m_wsgClient, m_repositoryId, WsgProjGuid);
                }
                catch
                {
                }
            }
        }


        /// <summary>
        /// Call saveProjectParticipants, maybe overwriting in derived types.
        /// </summary>
        protected virtual async Task<SaveProjectParticipantsResponse> SaveProjectParticipants(SaveProjectParticipantsRequest newParticipants)
        {
            // The polling save is cancelled through this token if it has not finished within 60
            // minutes.
            var cancellationTokenSource = new CancellationTokenSource();
            cancellationTokenSource.CancelAfter(TimeSpan.FromMinutes(60));
            m_context.Log("Client.Operations.SaveProjectParticipantsWithPollingAsync (add {0}, delete {1}, modify {2})",
                          newParticipants.CreateRequests.Count, newParticipants.DeleteRequests.Count, newParticipants.UpdateRequests.Count);
            try
            {
                return await m_wsgClient.Operations.SaveProjectParticipantsWithPollingAsync(m_repositoryId, newParticipants, null, null, cancellationTokenSource.Token).ConfigureAwait(false);
            }
            catch (AggregateException ex)
            {
                // Only AggregateException is converted by PreprocessAssetWiseException before
                // rethrowing; other exception types propagate unchanged.
                throw ex.PreprocessAssetWiseException();
            }
        }

        /// <summary>
        /// Starts from an empty snapshot; ProcessParticipants then adds every new participant and
        /// user to it, so the snapshot mirrors the new info.
        /// </summary>
        protected virtual SyncSnapshot CreateSnapshot()
        {
            return SyncSnapshot.CreateEmpty();
        }

        /// <summary>
        /// Both tasks are created, and so started, before the await, so attributes and participants
        /// update concurrently; WhenAll waits for both even if one fails.
        /// </summary>
        private async Task UpdateProject(SyncSnapshotOldState snapshotState)
        {
            var children = new List<Task> { UpdateProjectAttributes(), UpdateProjectParticipants(snapshotState) };
            await Task.WhenAll(children).ConfigureAwait(false);
        }

        /// <summary>
        /// Post actions run in the order they were queued; this resolves temporary ids in the order
        /// list and flushes deferred value lists before the reorder reads that list.
        /// </summary>
        private void PostProcessAttributes(IEnumerable<object> response, List<Action> postRequestActions, List<Guid> newAttributeOrder)
        {
            if (response == null)
                return;

            m_context.Log("postRequestActions x{0}", new object[] {postRequestActions.Count});
            foreach (var postrequestAction in postRequestActions)
            {
                postrequestAction();
            }

            try
            {
                if (newAttributeOrder.Any())
                {
                    m_context.Log("Client.Operations.ReorderProjectSetItemAttributeTemplates");
                    // The reorder is started on the thread pool without waiting for it, so the
                    // catch sees only exceptions raised while queuing, not failures of the
                    // reorder.
                    Task.Run(() => m_wsgClient.Operations.ReorderProjectSetItemAttributeTemplates(m_repositoryId, newAttributeOrder, null)).ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                m_context.Log(ex.ToString());
            }
        }

        /// <summary>
        /// Wraps the virtual save in a "SaveSnapshot" log scope; it may be called twice per update,
        /// early from ProcessParticipants and again from UpdateProjectParticipants.
        /// </summary>
        private async Task SaveSnapshot(SyncSnapshot snapshot, SyncSnapshotOldState snapshotState)
        {
            await SaveSnapshot(m_context.CreateScope("SaveSnapshot"), snapshot, snapshotState).ConfigureAwait(false);
        }

        protected virtual async Task SaveSnapshot(ILogContext context, SyncSnapshot snapshot, SyncSnapshotOldState snapshotState)
        {
            // The IsSaved check lets a second call skip the save once the state reports itself
            // saved; a null snapshot is never saved.
            if (snapshot != null && !snapshotState.IsSaved)
            {
                if (CanAlterParticipants)
                    await snapshot.Save(context, m_wsgClient, m_repositoryId, WsgProjGuid, snapshotState).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Finds an existing template attribute by exact, case-sensitive name and returns a request
        /// that updates only its Value; with no match, or a null array, it returns a create request
        /// under the template and set. For example, an existing "PWAttribute" entry gets a value
        /// update, while a missing "TransmittalPWAttribute.FieldId" is created.
        /// </summary>
        private ICrudRequestMessage GetCreateOrUpdateAttributeRequest(ProjectPackageItemAttributeTemplateAttribute[] projectPackageItemAttributeTemplateAttribute,
                                                                      string attributeName, AttributeDataType attributeDataType, string value,
                                                                      Guid templateAttributeId, Guid templateSetId)
        {
            if (projectPackageItemAttributeTemplateAttribute != null)
            {
                var attribute = projectPackageItemAttributeTemplateAttribute.FirstOrDefault(t => t.Name == attributeName);
                if (attribute != null)
                    return m_wsgClient.ProjectSetItemAttributeTemplateAttributes.UpdateRequest(m_repositoryId, attribute.Id,
                        new ProjectPackageItemAttributeTemplateAttribute { Value = value}, attr => attr.Value);
            }
            return m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, attributeName, attributeDataType, value, templateAttributeId, templateSetId, WsgProjGuid);
        }

        /// <summary>
        /// One-to-one mapping between the two enums; any value outside the four known cases throws
        /// instead of defaulting.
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
        /// Builds the participant diff. New-info users are keyed by portal email, or by plain email
        /// when that is empty. Users without an id are created, users with an id are compared with
        /// the old user of the same key, and old users whose email no key matches are deleted. The
        /// current user's own change is not put in the returned request but queued separately in
        /// requests.
        /// </summary>
        private async Task<SaveProjectParticipantsRequest> ProcessParticipants(SyncSnapshotOldState snapshotState, SyncSnapshot snapshot, IMultipleRequestContext requests, SyncSnapshotDelta snapshotDelta)
        {
            var saveRequest = new SaveProjectParticipantsRequest();

            // Every new participant goes into the snapshot, independent of whether any request is
            // made for it.
            if (m_newInfo.InternalParticipants != null && m_newInfo.InternalParticipants.Participants != null)
            {
                foreach (var wfp in m_newInfo.InternalParticipants.Participants)
                {
                    snapshot.AddParticipant(wfp);
                }
            }

            var updatedParticipants = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            PWTrInternalPerson updatedCurrentParticipant = null;
            // A null InternalParticipants in the new info yields an empty loop, so nothing is
            // created or updated; old users may still be deleted below.
            foreach (var updatedParticipant in m_newInfo.InternalParticipants == null ? new PWTrInternalPerson[0] : m_newInfo.InternalParticipants.Users)
            {
                // Users with an empty email are skipped entirely: they get no key and no snapshot
                // entry.
                if (!string.IsNullOrEmpty(updatedParticipant.Email))
                {
                    // A user without the view-package right is "forced": never created, and
                    // deleted if they already exist.
                    bool forced = !updatedParticipant.IsRightViewPackage;
                    // Key example: Email "a@x" and PortalEmail "b@y" give the key "b@y"; with an
                    // empty PortalEmail the key is "a@x".
                    string email = string.IsNullOrEmpty(updatedParticipant.PortalEmail) ? updatedParticipant.Email : updatedParticipant.PortalEmail;
                    // A stored participant whose portal email differs from its email, case
                    // ignored, and who has no account URI and is not forced, is deleted. Its Id is
                    // cleared so the new-participant branch below re-creates it under Email.
                    if (Guid.Empty != updatedParticipant.Id 
                        && !string.IsNullOrEmpty(updatedParticipant.PortalEmail) 
                        && !updatedParticipant.PortalEmail.Equals(updatedParticipant.Email, StringComparison.InvariantCultureIgnoreCase)
                        && string.IsNullOrEmpty(updatedParticipant.AccountUri)
                        && !forced)
                    {
                        saveRequest.AddDeleteRequest(updatedParticipant.Id);
                        updatedParticipant.Id = Guid.Empty;
                    }

                    // The key set ignores case and later decides which old users survive the
                    // deletion pass.
                    updatedParticipants.Add(email);
                    snapshot.AddUser(updatedParticipant);

                    if (updatedParticipant.Id == Guid.Empty)
                    {
                        // For a non-admin, CurrentUser.Intersect may replace updatedUser through
                        // the ref parameter; the create request then takes its rights from
                        // updatedUser but its email and role title from updatedParticipant.
                        InternalUserPermissions updatedUser = updatedParticipant;
                        // isAllowedToManage ends up false only when there is no current user at
                        // all; any known current user may add participants.
                        bool isAllowedToManage = IsAdmin;
                        if (!IsAdmin && CurrentUser != null)
                        {
                            CurrentUser.Intersect(ref updatedUser);
                            isAllowedToManage = true;
                        }

                        if (isAllowedToManage && !forced)
                        {
                            saveRequest.AddCreateRequest(updatedParticipant.Email,
                                                         updatedUser.IsRightPublishTransmittal,
                                                         updatedUser.IsRightReceiveSubmittal,
                                                         updatedUser.IsRightViewPackage,
                                                         updatedUser.IsRightReviewAnswer,
                                                         updatedUser.IsAdmin ? ProjectParticipantRole.Admin : ProjectParticipantRole.User,
                                                         updatedParticipant.RoleTitle);
                            // Delta keys are lower-cased emails, matching the other delta writes
                            // in this method.
                            if (m_isSnapshotMissing)
                                snapshotDelta.ParticipantsAdded.Add(updatedParticipant.Email.ToLower(), new UserPermissionsWithMembership(updatedParticipant));
                        }
                    }
                    else if (m_oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, email, StringComparison.InvariantCultureIgnoreCase)) is PWTrInternalPerson originalUser)
                    {
                        // A non-admin who changed anyone's admin flag aborts the whole participant
                        // update with an exception.
                        if (!IsAdmin && originalUser.IsAdmin != updatedParticipant.IsAdmin)
                            throw new Exception(Resources.Error_CannotRevokeAdminPermissions);

                        if (forced)
                        {
                            saveRequest.AddDeleteRequest(updatedParticipant.Id);
                            if (m_isSnapshotMissing)
                                snapshotDelta.ParticipantsDeleted.Add(updatedParticipant.Email.ToLower());
                        }
                        else if (originalUser.IsRightPublishTransmittal != updatedParticipant.IsRightPublishTransmittal ||
                                 originalUser.IsRightReceiveSubmittal != updatedParticipant.IsRightReceiveSubmittal ||
                                 originalUser.IsRightViewPackage != updatedParticipant.IsRightViewPackage ||
                                 originalUser.IsRightReviewAnswer != updatedParticipant.IsRightReviewAnswer ||
                                 (IsAdmin && originalUser.IsAdmin != updatedParticipant.IsAdmin ||
                                 originalUser.RoleTitle != updatedParticipant.RoleTitle))
                        {
                            // The current user's own change is held back and sent through the
                            // separate update at the end of this method, not through the polling
                            // save.
                            if (updatedParticipant.Email.Equals(m_oldInfo.CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase))
                            {
                                updatedCurrentParticipant = updatedParticipant;
                            }
                            else
                            {
                                saveRequest.AddUpdateRequest(new ProjectParticipant
                                    {
                                        Id = updatedParticipant.Id,
                                        CanIssue = updatedParticipant.IsRightPublishTransmittal,
                                        CanReview = updatedParticipant.IsRightViewPackage,
                                        CanReceive = updatedParticipant.IsRightReceiveSubmittal,
                                        CanReviewAnswer = updatedParticipant.IsRightReviewAnswer,
                                        RoleTitle = updatedParticipant.RoleTitle,

                                        Role = (IsAdmin || originalUser.IsAdmin) && updatedParticipant.IsAdmin
                                                   ? ProjectParticipantRole.Admin
                                                   : ProjectParticipantRole.User,
                                    });

                                if (m_isSnapshotMissing)
                                    snapshotDelta.AddUpdatedParticipant(updatedParticipant.Email.ToLower(), new UserPermissionsWithMembership(updatedParticipant), new UserPermissionsWithMembership(originalUser));
                            }
                        }
                    }
                }
            }

            // Removal needs the CanRemoveParticipants rights, which differ from the rights that
            // allow creation; old users without email or without id are never deleted.
            foreach (var originalUser in m_oldInfo.InternalParticipants.Users)
            {
                // Old emails are looked up in the key set case-insensitively, so an old user
                // survives when their email equals a new user's key, portal email included.
                if (CanRemoveParticipants && !string.IsNullOrEmpty(originalUser.Email) && !updatedParticipants.Contains(originalUser.Email) && originalUser.Id != Guid.Empty)
                {
                    saveRequest.AddDeleteRequest(originalUser.Id);
                    if (m_isSnapshotMissing)
                        snapshotDelta.ParticipantsDeleted.Add(originalUser.Email.ToLower());
                }
            }

            // The current user's own update goes into the "Update Current" batch rather than into
            // the returned request, limited to the six listed properties.
            if (updatedCurrentParticipant != null && CanAlterParticipants)
            {
                // When the current user gives up the publish right, the snapshot is saved here,
                // before the batch carrying that change executes; the later call then finds the
                // state saved.
                if (!updatedCurrentParticipant.IsRightPublishTransmittal)
                    await SaveSnapshot(snapshot, snapshotState).ConfigureAwait(false);

                requests.Add(m_wsgClient.ProjectParticipants.UpdateRequest(m_repositoryId, updatedCurrentParticipant.Id, new ProjectParticipant
                {
                    CanIssue = updatedCurrentParticipant.IsRightPublishTransmittal,
                    CanReview = updatedCurrentParticipant.IsRightViewPackage,
                    CanReceive = updatedCurrentParticipant.IsRightReceiveSubmittal,
                    CanReviewAnswer = updatedCurrentParticipant.IsRightReviewAnswer,
                    RoleTitle = updatedCurrentParticipant.RoleTitle,
                    Role = updatedCurrentParticipant.IsAdmin ? ProjectParticipantRole.Admin : ProjectParticipantRole.User,
                }, x => new {x.CanIssue, x.CanReview, x.CanReceive, x.CanReviewAnswer, x.RoleTitle, x.Role}));

                if (m_isSnapshotMissing)
                {
                    // The old entry is matched by lower-cased email, case ignored; if none
                    // matches, the delta is built with a null old participant.
                    var oldParticipant = m_oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, updatedCurrentParticipant.Email.ToLower(), StringComparison.InvariantCultureIgnoreCase));
                    snapshotDelta.AddUpdatedParticipant(updatedCurrentParticipant.Email.ToLower(), new UserPermissionsWithMembership(updatedCurrentParticipant), new UserPermissionsWithMembership(oldParticipant));
                }
            }
            // The returned request may be empty; the caller checks the three counts before calling
            // the service.
            return saveRequest;
        }

        /// <summary>
        /// Rewrites one existing template. The four mapping attributes are updated in place or
        /// created. The file-system attribute is set when an association exists and deleted
        /// otherwise. Finally the template's predefined values and required flag are replaced.
        /// </summary>
        private void UpdateProjectAttribute(Guid templateSetId, TransmittalPWAttribute pwAttribute, ProjectSetItemAttributeTemplate projectSetItemAttributeTemplate, bool isRequired, 
            ICollection<PredefinedValue> valueList, IMultipleRequestContext requests, List<Action> postRequestActions)
        {
            Guid templateId = projectSetItemAttributeTemplate.Id;
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.TableId",
                                             AttributeDataType.Integer, pwAttribute.TableId.ToString(), templateId, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.FieldId",
                                             AttributeDataType.Integer, pwAttribute.FieldId.ToString(), templateId, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "TransmittalPWAttribute.FieldName",
                                             AttributeDataType.String, pwAttribute.FieldName, templateId, templateSetId));
            requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, "PWAttribute",
                                             AttributeDataType.String, pwAttribute.Name, templateId, templateSetId));

            if (pwAttribute.FileSystemAssociation != AttributeFileAssociation.None)
            {
                FileSystemAttributeType fileSystemAttributeType = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                requests.Add(GetCreateOrUpdateAttributeRequest(projectSetItemAttributeTemplate.Attributes, typeof(FileSystemAttributeType).Name,
                                                AttributeDataType.Integer, ((int)fileSystemAttributeType).ToString(), templateId, templateSetId));
            }
            else
            {
                // With no file association, a leftover file-system attribute from an earlier sync
                // is removed so the template no longer claims one.
                var existAttribute = projectSetItemAttributeTemplate.Attributes.FirstOrDefault(t => t.Name ==  typeof(FileSystemAttributeType).Name);
                if (existAttribute != null)
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.DeleteRequest(m_repositoryId, existAttribute.Id));
            }

            // This update sends PredefinedValues as given; a null valueList is sent as null along
            // with IsValueRequired.
            var updateRequest = m_wsgClient.ProjectSetItemAttributeTemplates.UpdateRequest(
                m_repositoryId, templateId,
                new ProjectSetItemAttributeTemplate { PredefinedValues = valueList, IsValueRequired = isRequired },
                attr => new { attr.PredefinedValues, attr.IsValueRequired } );

            // Short or null lists ride in the main batch; for example 30 values exceed the limit
            // of 25 and take the deferred path below.
            if (valueList == null || valueList.Count <= LargeValueListMinCount)
            {
                requests.Add(updateRequest);
                return;
            }

            // The large update goes into an inner scope that a post-request action executes
            // synchronously after the main batch has run.
            var innerScope = requests.StartMultipleRequestScope("Update value list");
            innerScope.Add(updateRequest);
            postRequestActions.Add(() =>
            {
                innerScope.Execute(m_wsgClient);
            });
        }

        /// <summary>
        /// Syncs the project's Default template set with the new columns. Matching is by name, case
        /// ignored: matched templates are updated, unmatched attributes create new templates with
        /// their mapping attributes, and templates left unmatched are scheduled for deletion. Ids
        /// are appended to newOrder in column order, followed by the ids of templates to be
        /// deleted.
        /// </summary>
        private void UpdateProjectAttributeSet(TransmittalPWAttribute[] attributeSet, IMultipleRequestContext requests, IMultipleRequestContext requestsToDelete, List<Guid> newOrder, List<Action> postRequestActions)
        {
            // SingleOrDefault throws if the project holds more than one Default set; with none,
            // nothing in the set changes.
            var projectSetItemAttributeTemplatesSet =
                m_wsgProject.PackageItemAttributeTemplatesSets.SingleOrDefault(x => x.Type == PackageItemAttributeTemplatesSetType.Default);

            if (projectSetItemAttributeTemplatesSet == null)
                return;

            var templates = new Dictionary<string, ProjectSetItemAttributeTemplate>();
            var names = new HashSet<string>();
            foreach (var template in projectSetItemAttributeTemplatesSet.ItemAttributeTemplates)
            {
                // Keys are lower-cased, so two existing templates whose names differ only by case
                // make Add throw.
                templates.Add(template.Name.ToLower(), template);
            }

            foreach (var pwAttribute in attributeSet)
            {
                // When two columns share a name apart from case, the first one wins and later
                // duplicates are ignored.
                string pwAttributeNameKey = pwAttribute.Name.ToLower();

                // Make sure attribute names are all unique (ignoring case)
                if (names.Contains(pwAttributeNameKey))
                    continue;

                names.Add(pwAttributeNameKey);

                IList<PredefinedValue> valueList = null;
                if (pwAttribute.ValueList != null)
                {
                    // Keeps the first entry per Value: [A/x, A/y, B/z] becomes [A/x, B/z].
                    valueList = pwAttribute.ValueList.GroupBy(x => x.Value).Select(g => g.First()).Select(
                        v => new PredefinedValue { Value = v.Value, Description = v.Description }).ToList();
                }
                requests.MarkMilestone();

                if (templates.TryGetValue(pwAttributeNameKey, out ProjectSetItemAttributeTemplate updatedTemplate))
                {
                    // update existing template
                    newOrder.Add(updatedTemplate.Id);
                    // Matched templates keep their place in the order, but their content is
                    // rewritten only when FieldId is positive.
                    if (pwAttribute.FieldId > 0)
                        UpdateProjectAttribute(projectSetItemAttributeTemplatesSet.Id, pwAttribute, updatedTemplate, pwAttribute.IsRequired, valueList, requests, postRequestActions);

                    // Removing the match leaves only unmatched templates in the map, and those are
                    // deleted at the end.
                    templates.Remove(pwAttributeNameKey);
                }
                else
                {
                    // Add new template
                    AttributeDataType dataType;
                    // A file-size or upload-time association fixes the data type; otherwise the
                    // column's own type maps across, and unknown types become String.
                    switch (pwAttribute.FileSystemAssociation)
                    {
                        case AttributeFileAssociation.FileSize:
                            dataType = AttributeDataType.IntegerSizeInBytes;
                            break;
                        case AttributeFileAssociation.UploadTime:
                            dataType = AttributeDataType.DateTime;
                            break;
                        default:
                            switch (pwAttribute.DataType)
                            {
                                case PWViewColumnDataType.DateTime: dataType = AttributeDataType.DateTime; break;
                                case PWViewColumnDataType.Boolean: dataType = AttributeDataType.Boolean; break;
                                case PWViewColumnDataType.Decimal: dataType = AttributeDataType.Decimal; break;
                                case PWViewColumnDataType.Integer: dataType = AttributeDataType.Integer; break;
                                case PWViewColumnDataType.IntegerSizeInBytes: dataType = AttributeDataType.IntegerSizeInBytes; break;
                                default: dataType = AttributeDataType.String; break;
                            }
                            break;
                    }

                    WSGSharp.ICreateRequestMessage<ProjectSetItemAttributeTemplate> request;
                    IList<PredefinedValue> postponedValues = null;
                    if (valueList != null)
                    {
                        if (valueList.Count <= LargeValueListMinCount)
                        {
                            request = m_wsgClient.ProjectSetItemAttributeTemplates.CreateRequest(m_repositoryId, pwAttribute.Name, dataType,
                                                                                                  GetFileSystemAttribute(pwAttribute.FileSystemAssociation),
                                                                                                  pwAttribute.IsRequired,
                                                                                                  false, valueList, projectSetItemAttributeTemplatesSet.Id, WsgProjGuid);
                        }
                        else
                        {
                            // Large lists are left out of the create request and written by a
                            // post-request action once the new template's real id is known.
                            postponedValues = valueList;

                            request = m_wsgClient.ProjectSetItemAttributeTemplates.CreateRequest(m_repositoryId, pwAttribute.Name, dataType,
                                                                                              GetFileSystemAttribute(pwAttribute.FileSystemAssociation),
                                                                                              pwAttribute.IsRequired,
                                                                                              false, null, projectSetItemAttributeTemplatesSet.Id, WsgProjGuid);
                        }
                    }
                    else
                    {
                        request = m_wsgClient.ProjectSetItemAttributeTemplates.CreateRequest(m_repositoryId, pwAttribute.Name, dataType,
                                                                                             GetFileSystemAttribute(pwAttribute.FileSystemAssociation),
                                                                                             pwAttribute.IsRequired,
                                                                                             false, null, projectSetItemAttributeTemplatesSet.Id, WsgProjGuid);
                    }
                    requests.Add(request);
                    if (postponedValues != null)
                    {
                        postRequestActions.Add(() =>
                        {
                            // If we have this "postponed" action, the request value was null; we must do the update now..
                            m_wsgClient.ProjectSetItemAttributeTemplates.Update(m_repositoryId, request.Response.Id, new ProjectSetItemAttributeTemplate { PredefinedValues = postponedValues}, attr => new { attr.PredefinedValues }, null);
                        });
                    }

                    // The slot index is captured before Add, so the action below overwrites
                    // exactly the temporary id placed here.
                    var idx = newOrder.Count;
                    newOrder.Add(request.TemporaryId);

                    // These attribute creates refer to the template by its temporary id, which
                    // lets them share one batch with the template's own create.
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.TableId", 
                                                                                                     AttributeDataType.Integer, pwAttribute.TableId.ToString(), request.TemporaryId, projectSetItemAttributeTemplatesSet.Id,
                                                                                                     WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.FieldId", 
                                                                                                     AttributeDataType.Integer, pwAttribute.FieldId.ToString(), request.TemporaryId, projectSetItemAttributeTemplatesSet.Id,
                                                                                                     WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "TransmittalPWAttribute.FieldName", 
                                                                                                     AttributeDataType.String, pwAttribute.FieldName, request.TemporaryId, projectSetItemAttributeTemplatesSet.Id,
                                                                                                     WsgProjGuid));
                    requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, "PWAttribute", 
                                                                                                     AttributeDataType.String, pwAttribute.Name, request.TemporaryId, projectSetItemAttributeTemplatesSet.Id,
                                                                                                     WsgProjGuid));

                    postRequestActions.Add(() =>
                                                {
                                                    // Replaces the temporary id with the server id
                                                    // before PostProcessAttributes sends the order.
                                                    newOrder[idx] = request.Response.Id;
                                                }
                        );
                    
                    if (pwAttribute.FileSystemAssociation != AttributeFileAssociation.None)
                    {
                        FileSystemAttributeType fileSystemAttributeType = GetFileSystemAttribute(pwAttribute.FileSystemAssociation);
                        requests.Add(m_wsgClient.ProjectSetItemAttributeTemplateAttributes.CreateRequest(m_repositoryId, typeof(FileSystemAttributeType).Name, 
                                                                                                         AttributeDataType.Integer, ((int)fileSystemAttributeType).ToString(),
                                                                                                         request.TemporaryId, projectSetItemAttributeTemplatesSet.Id, WsgProjGuid));
                    }
                }
            }

            // The rest should be deleted
            foreach (var template in templates)
            {
                // Deleted templates are still appended to the order list, after all kept and new
                // ones.
                Guid guid = template.Value.Id;
                newOrder.Add(guid);
                requestsToDelete.Add(m_wsgClient.ProjectSetItemAttributeTemplates.DeleteRequest(m_repositoryId, guid));
            }
        }

        /// <summary>
        /// Compares the two column lists by position, so the same columns in another order count as
        /// changed. For each pair it compares FieldName, Name only when FieldName is null, the
        /// required flag, and the value lists by count and then as sorted sets of
        /// "Value=Description". A null old list equals only a null new list; a null value list
        /// counts as size 0. Data type and file association are not compared.
        /// </summary>
        private static bool ColumnSetsAreEqual(TransmittalPWAttribute[] oldAttributes, TransmittalPWAttribute[] newAttributes)
        {
            if (oldAttributes == null)
                return null == newAttributes;

            if (oldAttributes.Length != newAttributes.Length)
                return false;

            for (int i = 0; i < oldAttributes.Length; i++)
            {
                if (oldAttributes[i].FieldName != newAttributes[i].FieldName)
                    return false;

                if (oldAttributes[i].FieldName == null && oldAttributes[i].Name != newAttributes[i].Name)
                    return false;

                if (oldAttributes[i].IsRequired != newAttributes[i].IsRequired)
                    return false;

                int oldSize = oldAttributes[i].ValueList == null ? 0 : oldAttributes[i].ValueList.Count;
                int newSize = newAttributes[i].ValueList == null ? 0 : newAttributes[i].ValueList.Count;

                if (oldSize != newSize)
                    return false;

                if (oldAttributes[i].ValueList != null && newAttributes[i].ValueList != null)
                {
                    // Sorting both lists by the combined string makes the pairwise Zip below
                    // ignore the order of values, so [A=x, B=y] equals [B=y, A=x].
                    var oldValueList = oldAttributes[i].ValueList.OrderBy(s => string.Format("{0}={1}", s.Value, s.Description));
                    var newValueList = newAttributes[i].ValueList.OrderBy(s => string.Format("{0}={1}", s.Value, s.Description));

                    var areEqual = oldValueList.Zip(newValueList, (a, b) => a.Value == b.Value && a.Description == b.Description);

                    if (areEqual.Any(a => !a))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Turns each changed attribute into an update of the existing project attribute with that
        /// exact name, or into a create if none exists; SingleOrDefault throws if two project
        /// attributes share the name. The returned scope is empty when nothing changed, and the
        /// caller adds more requests to it.
        /// </summary>
        private IMultipleRequestContext GetChangedProjectAttributeRequests()
        {
            var changedAttributes = CollectChangedProjectAttributes();

            var requests = m_context.StartMultipleRequestScope("ProjectAttributes");
            requests.SetCanSplit(110);

            if (changedAttributes.Count > 0)
            {
                m_context.Log("{0} project attributes to add/modify", new object[] {changedAttributes.Count});

                var projectAttributes = m_wsgProject.Attributes;
                foreach (var attr in changedAttributes)
                {
                    ProjectAttribute pattr = projectAttributes.SingleOrDefault(x => x.Name == attr.Name);
                    if (pattr != null)
                    {
                        requests.Add(m_wsgClient.ProjectAttributes.UpdateRequest(m_repositoryId, pattr.Id,
                            new ProjectAttribute { Value = attr.Value }, x => x.Value));
                    }
                    else
                    {
                        requests.Add(m_wsgClient.ProjectAttributes.CreateRequest(m_repositoryId, attr.Name, attr.DataType, attr.Value, WsgProjGuid));
                    }
                }
            }

            return requests;
        }

        /// <summary>
        /// The four link attributes are compared for every user; numbering rules, view, lock flag
        /// and storage are considered only for an admin. Each change becomes one named attribute
        /// carrying the new value, except numbering rules, which become two.
        /// </summary>
        private List<Attribute> CollectChangedProjectAttributes()
        {
            var changedAttributes = new List<Attribute>();

            if (m_oldInfo.ProjectWiseUri != m_newInfo.ProjectWiseUri)
                changedAttributes.Add(new Attribute(m_newInfo.ProjectWiseUri) { Name = "PW_PROJ_URI" });

            if (m_oldInfo.ProjectWisePath != m_newInfo.ProjectWisePath)
                changedAttributes.Add(new Attribute(m_newInfo.ProjectWisePath) { Name = "PW_PROJ_PATH" });

            if (m_oldInfo.ProjectWiseName != m_newInfo.ProjectWiseName)
                changedAttributes.Add(new Attribute(m_newInfo.ProjectWiseName) { Name = "PW_PROJ_NAME" });

            if (m_oldInfo.LinkedProjectID != m_newInfo.LinkedProjectID)
                changedAttributes.Add(new Attribute(m_newInfo.LinkedProjectID.ToString()) { Name = "PW_PROJ_ID" });

            if (!IsAdmin)
                return changedAttributes;

            // A null new rule set is never written, so clearing numbering rules does not reach the
            // server; a changed or newly set rule set writes its prefix and width.
            if (null != m_newInfo.TransmittalNumberingRules)
            {
                if (null == m_oldInfo.TransmittalNumberingRules || !m_oldInfo.TransmittalNumberingRules.Equals(m_newInfo.TransmittalNumberingRules))
                {
                    changedAttributes.AddRange(MakeNumberingAttributes(m_newInfo.TransmittalNumberingRules, true));
                }
            }

            if (null != m_newInfo.SubmittalNumberingRules)
            {
                if (null == m_oldInfo.SubmittalNumberingRules || !m_oldInfo.SubmittalNumberingRules.Equals(m_newInfo.SubmittalNumberingRules))
                {
                    changedAttributes.AddRange(MakeNumberingAttributes(m_newInfo.SubmittalNumberingRules, false));
                }
            }

            if (m_oldInfo.TransmittalsViewId != m_newInfo.TransmittalsViewId)
                changedAttributes.Add(new Attribute(m_newInfo.TransmittalsViewId) { Name = "TrViewId" });

            if (m_oldInfo.TransmittalsViewName != m_newInfo.TransmittalsViewName)
                changedAttributes.Add(new Attribute(m_newInfo.TransmittalsViewName) { Name = "TrViewName" });

            if (m_oldInfo.LockSubmittalDocuments != m_newInfo.LockSubmittalDocuments)
                changedAttributes.Add(new Attribute(m_newInfo.LockSubmittalDocuments) { Name = "LockSubmittalDocuments" });

            // Storage is compared with Equals and sent in the string form that
            // PWDataStorage.GetString produces; a null new storage leaves the stored value alone.
            if (m_newInfo.IncomingDataStorage != null)
            {
                if (m_oldInfo.IncomingDataStorage == null || !m_oldInfo.IncomingDataStorage.Equals(m_newInfo.IncomingDataStorage))
                {
                    changedAttributes.Add(new Attribute(PWDataStorage.GetString(m_newInfo.IncomingDataStorage)) { Name = "PW_PROJ_STORAGE" });
                }
            }

            return changedAttributes;
        }

        /// <summary>
        /// Emits two attributes per rule set: for a transmittal, "TrNumPrefix" and "TrNumWidth";
        /// for a submittal, "SmNumPrefix" and "SmNumWidth". The width is stored as a double, so a
        /// width of 4 becomes 4.0.
        /// </summary>
        private static IEnumerable<Attribute> MakeNumberingAttributes(NumberingRules rule, bool isTransmittal)
        {
            string prefix = isTransmittal ? "Tr" : "Sm";
            return new Attribute[]
                            {
                                new Attribute(rule.Prefix) {Name = prefix + "NumPrefix"},
                                new Attribute((double)rule.Width) {Name = prefix + "NumWidth"},
                            };
        }

        /// <summary>
        /// Searches the old users once for the entry whose email equals CurrentUserEmail, case
        /// ignored under the current culture; the result, null included, is reused by every
        /// permission property.
        /// </summary>
        private PWTrInternalPerson CurrentUser
        {
            get
            {
                if (!m_isCurrentUserSet)
                {
                    if (m_oldInfo.InternalParticipants != null && m_oldInfo.InternalParticipants.Users != null)
                        m_currentUser = m_oldInfo.InternalParticipants.Users.FirstOrDefault(u => string.Equals(u.Email, m_oldInfo.CurrentUserEmail, StringComparison.CurrentCultureIgnoreCase));

                    m_isCurrentUserSet = true;
                }
                return m_currentUser;
            }
        }

        /// <summary>
        /// With no current user every permission check is false, so only the four link attributes
        /// and the "Update Current" batch are processed.
        /// </summary>
        private bool IsAdmin
        {
            get
            {
                return CurrentUser != null && CurrentUser.IsAdmin;
            }
        }

        /// <summary>
        /// Admin, publish or review-answer rights allow a snapshot and participant changes.
        /// </summary>
        private bool CanAlterParticipants
        {
            get
            {
                return CurrentUser != null && (CurrentUser.IsAdmin || CurrentUser.IsRightPublishTransmittal || CurrentUser.IsRightReviewAnswer);
            }
        }

        /// <summary>
        /// Removal is allowed by admin, publish or receive-submittal rights, a set that differs
        /// from CanAlterParticipants.
        /// </summary>
        private bool CanRemoveParticipants
        {
            get
            {
                return CurrentUser != null && (CurrentUser.IsAdmin || CurrentUser.IsRightPublishTransmittal || CurrentUser.IsRightReceiveSubmittal);
            }
        }
    }
}
