/*
 * Wraps service operations for package and RFI responses, recall, acknowledgement and rejection,
 * and most methods return freshly reloaded state after each change. The save paths collect create,
 * delete and update requests into one list and send them in a single multipart request. Before
 * that, they upload added ProjectWise attachments, sharing one lazily created datasource and one
 * temp folder. A static dictionary of ProfilingAction values holds named timers keyed by Guid:
 * StartProfilingAction adds one, SetProfilingActionMilestone stamps every running one, and
 * FinishProfilingAction stops and removes one. Helpers map service person records into transmittal
 * person types.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;
using BlobTransferUI;
using ProjectWise;
using Microsoft.WindowsAzure.Storage.Blob;
using TransmittalLib.Helpers;
using TransmittalLib.RefHealing;
using TransmittalTypes;
using WSGSharp;
using PWResources = ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        #region Public members

        #region RFI Advisory

        private static readonly object InstanceLock = new object();

        /// <summary>
        /// Sends one delete per review id in a single multipart request, then reloads the advisory
        /// responses for responseID so the caller sees the list after removal.
        /// </summary>
        public IEnumerable<PWRFIAdvisoryResponse> RemoveAdvisoryRecipients(
            PackageId transmittalUri,
            Guid responseID,
            IEnumerable<Guid> reviewIDs)
        {
            var deleteRequests = reviewIDs
                .Select(reviewerId =>
                    WsgClient
                        .IncomingRfiQuestionRecipientAnswerAdvisoryAnswers
                        .DeleteRequest(transmittalUri.BentleyConnectKey, reviewerId))
                .Cast<ICrudRequestMessage>()
                .ToList();
            WsgClient.ExecuteMultipartRequest(deleteRequests, null);
            return GetIncomingRFIAdvisoryResponses(transmittalUri.BentleyConnectKey, responseID);
        }

        #endregion

        public void Recall(PackageId packageId, string reason)
        {
            WsgClient.Operations.Recall(packageId.BentleyConnectKey,
                packageId.Id, reason);
        }

        public void UnlockResponse(PackageId packageId, Guid responseId)
        {
            WsgClient.Operations.UnlockResponse(packageId.BentleyConnectKey, packageId.Id, responseId);
        }

        public void Acknowledge(PackageId packageId)
        {
            WsgClient.Operations.AcknowledgeIncomingPackage(packageId.BentleyConnectKey,
                packageId.Id);
        }

        public void RejectPackage(PackageId packageId, string comments)
        {
            WsgClient.Operations.Reject(packageId.BentleyConnectKey,
                packageId.Id, comments);
        }

        /// <summary>
        /// Sends the answer, then reloads the submittal RFI and returns its responses.
        /// </summary>
        public IEnumerable<PWRFIResponse> SendRFIResponse(PackageId rfiUri, Guid responseId)
        {
            WsgClient.Operations.SendQuestionAnswer(rfiUri.BentleyConnectKey, responseId);
            var rfi = GetSubmittalRFI(rfiUri);
            return rfi.Responses;
        }

        /// <summary>
        /// Saves attachment changes, text and type, then returns the responses of the reloaded
        /// submittal RFI.
        /// </summary>
        public IEnumerable<PWRFIResponse> SaveRFIResponse(PackageId rfiUri, PWRFIResponse response)
        {
            SaveRFISubmittalResponse(rfiUri.BentleyConnectKey, response);
            var rfi = GetSubmittalRFI(rfiUri);
            return rfi.Responses;
        }

        /// <summary>
        /// Turns each attachment's State into a request: Added gives a create request, Removed
        /// gives a delete by FileId, and None gives nothing. For an Added attachment with a
        /// ProjectWise guid, the file is uploaded first, its new id is stored on the attachment,
        /// and a CloudFile binding is created immediately rather than in the batch. An Added
        /// attachment with an empty guid reuses its existing FileInstanceId.
        /// </summary>
        private void SaveRFISubmittalResponse(string repositoryId, PWRFIResponse response)
        {
            ProjectWise.Datasource ds = null;
            var requests = new List<ICrudRequestMessage>();
            string tempFolderPath = null;
            foreach (var doc in response.Attachments) {
                // In case of PWAttachmentState.None, do nothing because there's no attachment change.
                if (doc.State == PWAttachmentState.None) continue;
                if (doc.State == PWAttachmentState.Added) {
                    if (doc.PWAttachmentGuid != Guid.Empty) {
                        // The datasource is created only on the first upload and reused for the
                        // rest.
                        if (ds == null) ds = ProjectWise.Datasource.CreateFromActive();
                        // tempFolderPath is passed by ref, so all uploads share one folder, which
                        // is deleted after the loop.
                        var id = FileUploader.UploadAttachment(WsgClient, repositoryId, ds, doc.PWAttachmentGuid, ref tempFolderPath);
                        doc.FileInstanceId = id;
                        WsgClient
                            .FileBindings
                            .Create(repositoryId, id, doc.PWAttachmentGuid.ToString(), FileSourceType.CloudFile);
                    }
                    var createRequest = WsgClient
                        .IncomingRfiQuestionRecipientAnswerFiles
                        .CreateRequest(repositoryId, response.Id, doc.FileInstanceId);
                    requests.Add(createRequest);
                }
                if (doc.State == PWAttachmentState.Removed) {
                    requests.Add(WsgClient
                        .IncomingRfiQuestionRecipientAnswerFiles
                        .DeleteRequest(repositoryId, doc.FileId));
                }
            }
            // The temp folder is deleted after all uploads and before the batch is sent; any
            // failure during the delete is ignored.
            try { if (!string.IsNullOrEmpty(tempFolderPath)) Directory.Delete(tempFolderPath, true); } catch { }
            var answer = new IncomingRfiQuestionRecipientAnswer
            {
                Text = response.Text,
                Type = response.Type,
            };
            // The projection limits the update to Text and Type. This update is added last, after
            // all file requests.
            requests.Add(WsgClient.IncomingRfiQuestionRecipientAnswers.UpdateRequest(repositoryId, response.Id, answer,
                a => new
                {
                    a.Text,
                    a.Type
                }));
            WsgClient.ExecuteMultipartRequest(requests, null);
        }

        public IEnumerable<PWDocResponse> SaveResponses(PackageId transmittalUri, PWDocResponse[] responses)
        {
            SaveSubmittalResponses(transmittalUri.BentleyConnectKey, responses);
            return GetUpdatedResponses(transmittalUri);
        }

        /// <summary>
        /// Handles attachments the same way as SaveRFISubmittalResponse, but across every response,
        /// without creating file bindings, and passing the attachment's external doc id with each
        /// create request.
        /// </summary>
        private void SaveSubmittalResponses(string repositoryId, PWDocResponse[] responses)
        {
            ProjectWise.Datasource ds = null;
            var requests = new List<ICrudRequestMessage>();
            string tempFolderPath = null;

            foreach (var response in responses) {
                foreach (var attachment in response.Attachments) {
                    // In case of PWAttachmentState.None, do nothing because there's no attachment change.
                    if (attachment.State == PWAttachmentState.None) continue;
                    if (attachment.State == PWAttachmentState.Added) {
                        if (attachment.PWAttachmentGuid != Guid.Empty) {
                            if (ds == null) ds = ProjectWise.Datasource.CreateFromActive();
                            var id = FileUploader.UploadAttachment(WsgClient, repositoryId, ds, attachment.PWAttachmentGuid, ref tempFolderPath);
                            attachment.FileInstanceId = id;
                        }
                        var createRequest = WsgClient
                            .IncomingPackageItemResponseFiles
                            .CreateRequest(repositoryId, response.ResponseId, attachment.FileInstanceId, attachment.PWAttachmentGuid.GetExternalDocId());
                        requests.Add(createRequest);
                        // FileId takes the request's TemporaryId, so the attachment carries the
                        // temporary id of the file created in this batch.
                        attachment.FileId = createRequest.TemporaryId;
                    }
                    if (attachment.State == PWAttachmentState.Removed) {
                        requests.Add(WsgClient
                            .IncomingPackageItemResponseFiles
                            .DeleteRequest(repositoryId, attachment.FileId)
                        );
                    }
                }
            }

            // Only responses without a ResponseDate get a comment update, which copies
            // ReviewerComment into Comment. The query is deferred and is evaluated when it is
            // enumerated below.
            var addCommentRequests = responses
                .Where(x =>
                    !x.ResponseDate.HasValue)
                .Select(x =>
                    WsgClient.IncomingPackageItemResponses.UpdateSingleRequest(repositoryId, x.ResponseId,
                        new IncomingPackageItemResponse
                        {
                            Comment = x.ReviewerComment
                        },
                        i => new {i.Comment}));
            try { if (!string.IsNullOrEmpty(tempFolderPath)) Directory.Delete(tempFolderPath, true); } catch { }
            // Nothing is sent when there are no changes. In the batch, comment updates come before
            // file requests.
            if (addCommentRequests.Any() || requests.Any())
                WsgClient.ExecuteMultipartRequest(addCommentRequests.Concat(requests), null);
        }

        /// <summary>
        /// Executes the incoming-recipients request on its own, then converts its Response into
        /// PWDocResponse values relative to CurrentUser.
        /// </summary>
        public IEnumerable<PWDocResponse> GetUpdatedResponses(PackageId transmittalUri)
        {
            var incomingPackageRecipientsGetRequest = GetIncomingPackageRecipientsRequest(WsgClient, transmittalUri);
            WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { incomingPackageRecipientsGetRequest }, null);

            return PWTransmittal.ConvertIncomingResponses(incomingPackageRecipientsGetRequest.Response, CurrentUser);
        }

        /// <summary>
        /// The order matters: attachments and comments are saved, then SendResponses sends the
        /// given response ids, and finally the state is reloaded.
        /// </summary>
        public IEnumerable<PWDocResponse> SendResponses(PackageId transmittalUri, PWDocResponse[] responses)
        {
            SaveSubmittalResponses(transmittalUri.BentleyConnectKey, responses);

            WsgClient.Operations.SendResponses(transmittalUri.BentleyConnectKey,
                transmittalUri.Id,
                responses.Select(r => r.ResponseId));

            return GetUpdatedResponses(transmittalUri);
        }

        #region Profiler.

        /// <summary>
        /// A mutable struct that holds a reference-type Stopwatch and List. Copies taken from the
        /// dictionary therefore share the same timer and milestone list, which is why milestones
        /// added through a local copy are kept.
        /// </summary>
        [DebuggerDisplay("{ToString()}")]
        internal struct ProfilingAction
        {
            internal string Name;

            internal ProfilingAction(string name)
                : this()
            {
                Name = name;
                Stopwatch = new Stopwatch();
                Milestones = new List<Tuple<string, TimeSpan>>();
                Stopwatch.Start();
            }

            internal Stopwatch Stopwatch { get; private set; }

            internal List<Tuple<string, TimeSpan>> Milestones { get; private set; }

            public override string ToString()
            {
                var sb = new System.Text.StringBuilder();
                // Prints the total as minutes and two-digit seconds; for example, 65 seconds
                // prints "1:05". Hours are not shown, because only the Minutes component is used.
                sb.AppendFormat("[{0}] took total {1}:{2:00}", Name, Stopwatch.Elapsed.Minutes,
                    Stopwatch.Elapsed.Seconds);
                var previousTime = TimeSpan.Zero;
                foreach (var milestone in Milestones) {
                    // Each milestone shows the time since the previous one: milestones at 2 s and
                    // 5 s print 00:00:02 and 00:00:03.
                    sb.AppendFormat("; {0} - {1}", milestone.Item1, milestone.Item2 - previousTime);
                    previousTime = milestone.Item2;
                }
                // The remaining part appears only when the last milestone has a nonzero time.
                if (previousTime.Ticks > 0) {
                    sb.AppendFormat("; remaining - {0}", Stopwatch.Elapsed - previousTime);
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// Static, so it is shared by every instance; keys are the Guids returned by
        /// StartProfilingAction.
        /// </summary>
        private static Dictionary<Guid, ProfilingAction> s_profilerActions =
            new Dictionary<Guid, ProfilingAction>();

        #endregion

        /// <summary>
        /// An empty parentFolder means no folder filter and returns all enabled projects.
        /// Otherwise, the persistent ids of the folder's child projects are passed to
        /// GetEnabledProjects.
        /// </summary>
        public Guid[] GetEnabledSubprojectsByFolder(Guid parentFolder)
        {
            if (parentFolder == Guid.Empty) {
                return GetEnabledProjects();
            }
            var ds = Datasource.CreateFromActive();
            var subProjects = ds.Projects.SelectChilds(new ProjectId(parentFolder)).Select(x=>x.Id.PersistentId).ToArray();
            return GetEnabledProjects(subProjects);
        }

        /// <summary>
        /// Sends a Rejected reaction with the comments, then reloads the outgoing RFI.
        /// AcceptRFIAnswer does the same with Accepted.
        /// </summary>
        public IEnumerable<PWRFIResponse> RejectRFIAnswer(PackageId rfiUri, Guid responseId, string comments)
        {
            WsgClient.Operations.SendQuestionAnswerReaction(rfiUri.BentleyConnectKey, responseId,
                PackageQuestionAnswerReactionType.Rejected,
                comments);
            var rfi = GetOutgoingRFI(rfiUri);
            return rfi.Responses;
        }

        public IEnumerable<PWRFIResponse> AcceptRFIAnswer(PackageId rfiUri, Guid responseId, string comments)
        {
            WsgClient.Operations.SendQuestionAnswerReaction(rfiUri.BentleyConnectKey, responseId,
                PackageQuestionAnswerReactionType.Accepted,
                comments);
            var rfi = GetOutgoingRFI(rfiUri);
            return rfi.Responses;
        }

        #endregion

        #region Private members

        #region Profiler methods.

        public static Guid StartProfilingAction(string name)
        {
            var id = Guid.NewGuid();
            s_profilerActions.Add(id, new ProfilingAction(name));
            return id;
        }

        public static long FinishProfilingAction(Guid actionId)
        {
            // An unknown or already finished id returns 0.
            if (!s_profilerActions.ContainsKey(actionId)) return default(long);
            var action = s_profilerActions[actionId];
            action.Stopwatch.Stop();
            s_profilerActions.Remove(actionId);
            // The action is removed before returning, so finishing the same id a second time
            // returns 0.
            return action.Stopwatch.ElapsedMilliseconds;
        }

        public static void SetProfilingActionMilestone(string milestoneName)
        {
            // Adds the milestone to every running action, stamped with that action's own elapsed
            // time.
            foreach (var action in s_profilerActions) {
                var sa = action.Value;
                sa.Milestones.Add(new Tuple<string, TimeSpan>(milestoneName, action.Value.Stopwatch.Elapsed));
            }
        }

        #endregion 

        private static bool WhereIsActive(ProjectParticipant x)
        {
            return x.IsActive;
        }

        /// <summary>
        /// Turns a service person record into an external person with portal access set and the
        /// login name equal to the email. Membership holds one entry. With a ProjectLinkId, that
        /// entry takes the role title and company name. Without one, it uses an empty job title and
        /// the pending-company resource text, and ProjectLinkName falls back to the pending-project
        /// text.
        /// </summary>
        private static PWTrExternalPerson ToPWTrExternalPerson(BTSTypes.Operations.PersonInfo x)
        {
            return new PWTrExternalPerson()
            {
                Email = x.PersonEmail,
                FirstName = x.PersonName,
                LastName = x.PersonSurname,
                HasPortalAccess = true,
                PortalLoginName = x.PersonEmail,
                Membership = new[]
                {
                    x.ProjectLinkId.HasValue ?
                        new PWTrOrgMember
                        {
                            JobTitle = x.PersonRoleTitle,
                            OrgName = x.ProjectLinkCompanyName
                        } :
                        new PWTrOrgMember
                        {
                            JobTitle = "",
                            OrgName = PWResources.Pending_User_Company
                        }
                },
                Role = x.PersonRole,
                ProjectLinkId = x.ProjectLinkId,
                LinkInviteId = x.LinkInviteId,
                ProjectLinkName =
                    x.ProjectLinkId.HasValue ? x.ProjectLinkName : PWResources.Pending_User_Project,
                IsInternal = x.IsInternal
            };
        }

        #endregion
    }
}
