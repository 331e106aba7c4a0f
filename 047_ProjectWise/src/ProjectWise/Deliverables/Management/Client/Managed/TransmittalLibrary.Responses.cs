/*
 * Handles the recipient side of submittals and RFIs: adding and removing reviewers and advisors,
 * saving and sending responses with their attachments, and acknowledging, rejecting, recalling and
 * delegating packages. Most actions send one operation through m_wsgClient and then reload the
 * package or RFI, so the caller receives the server's state after the change. Saving first uploads
 * newly added attachments, taking ProjectWise ones through a lazily opened datasource and a shared
 * working directory that is deleted afterwards. It then sends the changes and file bindings.
 * GetLastSyncTime reads a stored sync time directly from the ProjectWise database.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using WSGSharp;
using DB = SQL;
using TR = BTSTypes;
using TRModel = BTSTypes.Operation;
using TROpModel = BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed
    {
    public partial class TransmittalLibrary
        {
        #region Submittal responses and attachments

        /// <summary>
        /// Every reviewer gets the consolidator except the consolidator itself, which gets null.
        /// With consolidator A and reviewers A and B, A is sent null and B is sent A. A null
        /// consolidatorId leaves every reviewer with null.
        /// </summary>
        public IEnumerable<PWDocResponse> AddAdditionalReviewers(ILogContext logScope, PackageId transmittalUri,
            IEnumerable<Guid> responseIds, DateTime dueDate, int dueReminderDays, string message,
            IEnumerable<Guid> reviewerIds, Guid? consolidatorId)
            {
            logScope.Log("Client.Operations.AddAdditionalReviewers ({0}, {1})", transmittalUri, dueDate);

            var responseReviewers = reviewerIds.Select(r => new TROpModel.ResponseReviewer
                {
                ParticipantId = r,
                ConsolidatorParticipantId =
                    consolidatorId == r
                    ? null
                    : consolidatorId,
                }) ;

            // The lazy reviewer query is materialized inside the try, and any failure is rethrown
            // in the form that ExceptionUnifier.Convert produces.
            try
                {
                m_wsgClient.Operations.AddAdditionalReviewersV2(transmittalUri.BentleyConnectKey,
                    responseIds, dueDate, dueReminderDays, message,
                    responseReviewers.ToArray(), null);
                }
            catch (Exception ex)
                {
                throw Helpers.ExceptionUnifier.Convert(ex);
                }

            // Returns only the current user's responses. TryGetValue leaves outcome null when the
            // reload has no entry for CurrentUser.
            IEnumerable<PWDocResponse> outcome;
            GetIncomingResponses(logScope, transmittalUri).TryGetValue(CurrentUser, out outcome);
            return outcome;
            }

        /// <summary>
        /// Reloads the incoming package and converts its responses into a dictionary keyed by
        /// string, using every recipient's PersonEmail. A missing package throws with the
        /// package-not-found message.
        /// </summary>
        protected Dictionary<string, IEnumerable<PWDocResponse>> GetIncomingResponses(ILogContext logScope,
            PackageId transmittalUri)
            {
            var packageResponse = GetIncomingPackage(logScope, transmittalUri);
            var package = packageResponse.Package;
            if (null == package)
                {
                throw new Exception(Resources.ErrorPackageNotFound);
                }

            var incomingTransmittal = new PWIncomingTransmittal(
                transmittalUri.BentleyConnectKey,
                package,
                CurrentUser);

            return PWDocResponse.ConvertIncomingResponses(
                incomingTransmittal,
                package.Recipients.Select(r => r.PersonEmail));
            }

        /// <summary>
        /// Sends the repository key, the incoming recipient id and the participant to delegate to.
        /// Nothing is reloaded afterwards.
        /// </summary>
        public void DelegateIncomingPackageRecipient(ILogContext logScope, PackageId transmittalUri,
            Guid incomingPackageRecipientId, Guid projectParticipantId)
            {
            logScope.Log("Client.Operations.DelegateIncomingPackageRecipientOperation.Execute ({0}, {1}, {2})",
                transmittalUri, incomingPackageRecipientId, projectParticipantId);
            m_wsgClient.Operations.DelegateIncomingPackageRecipientOperation.Execute(
                transmittalUri.BentleyConnectKey, incomingPackageRecipientId,
                projectParticipantId, null);
            }

        /// <summary>
        /// Reloads the RFI and returns the advisory responses of the response with the given id. An
        /// unknown id throws InvalidDataException.
        /// </summary>
        private IEnumerable<PWRFIAdvisoryResponse> GetIncomingRFIAdvisoryResponses(ILogContext logScope, PackageId packageUri,
            Guid responseId)
            {
            var rfi = GetSubmittalRFI(logScope, packageUri);
            var response = rfi.Responses.FirstOrDefault(r => r.Id == responseId);

            if (response == null)
                {
                throw new InvalidDataException();
                }

            return response.AdvisoryResponses;
            }

        public IEnumerable<PWRFIAdvisoryResponse> AddAdvisoryRecipients(ILogContext logScope, PackageId transmittalUri,
            Guid answerId, DateTime dueDate, int dueReminderDays, string message, IEnumerable<Guid> reviewerIds, Guid? consolidatorId)
            {
            // Applies the same consolidator rule as AddAdditionalReviewers, but a failing call
            // here is not passed through ExceptionUnifier. The returned advisory responses come
            // from a fresh RFI reload.
            var rfiResponseReviewers = reviewerIds.Select(r => new TROpModel.RfiAdvisor()
                {
                ParticipantId = r,
                ConsolidatorParticipantId =
                    consolidatorId == r
                    ? null
                    : consolidatorId
                });

            logScope.Log("Client.Operations.AddAnswerAdvisorsV2 ({0}, {1})", transmittalUri, answerId);
            m_wsgClient.Operations.AddAnswerAdvisorsV2(transmittalUri.BentleyConnectKey,
                answerId, dueDate, dueReminderDays, message, rfiResponseReviewers.ToArray(), null);

            return GetIncomingRFIAdvisoryResponses(logScope, transmittalUri, answerId);
            }

        public IEnumerable<PWDocResponse> RemoveAdditionalReviewers(ILogContext logScope, PackageId transmittalUri,
            IEnumerable<Guid> reviewerIds)
            {
            // All reviewer deletions, plus a recipients read, go into one multiple-request scope
            // and are sent by a single Execute. The responses are then reloaded separately and
            // filtered to CurrentUser.
            var requestScope = logScope.StartMultipleRequestScope("Remove Additional",
                reviewerIds.Select(reviewerId =>
                    m_wsgClient.IncomingPackageItemResponseAdditionalReviews.DeleteRequest(
                        transmittalUri.BentleyConnectKey, reviewerId)).Cast<ICrudRequestMessage>().ToArray());

            var incomingRecipientsRequest = GetIncomingPackageRecipientsRequest(m_wsgClient, transmittalUri);
            requestScope.Add(incomingRecipientsRequest);
            requestScope.Execute(m_wsgClient);
            IEnumerable<PWDocResponse> outcome;
            GetIncomingResponses(logScope, transmittalUri).TryGetValue(CurrentUser, out outcome);
            return outcome;
            }

        public IEnumerable<PWRFIAdvisoryResponse> RemoveAdvisoryRecipients(ILogContext logScope, PackageId transmittalUri,
            Guid responseId, IEnumerable<Guid> reviewIDs)
            {
            // Deletes every advisory answer by id in one batch. It then returns the advisory
            // responses of responseId from a fresh RFI reload, which throws if that response is
            // gone.
            IMultipleRequestContext request = logScope.StartMultipleRequestScope("Deleting advisory answers",
                reviewIDs.Select(reviewerId =>
                    m_wsgClient.IncomingRfiQuestionRecipientAnswerAdvisoryAnswers.DeleteRequest(
                        transmittalUri.BentleyConnectKey, reviewerId)).Cast<ICrudRequestMessage>().ToArray());

            request.Execute(m_wsgClient);

            return GetIncomingRFIAdvisoryResponses(logScope, transmittalUri, responseId);
            }

        public void Recall(ILogContext logScope, PackageId packageId, string reason)
            {
            // Recall, UnlockResponse and Acknowledge each forward one operation, keyed by the
            // package's repository key and id, and return nothing.
            logScope.Log("Client.Operations.Recall ({0})", packageId);
            m_wsgClient.Operations.Recall(packageId.BentleyConnectKey,
                packageId.Id, reason, null);
            }

        public void UnlockResponse(ILogContext logScope, PackageId packageId, Guid responseId)
            {
            logScope.Log("Client.Operations.UnlockResponse ({0}, {1})", packageId, responseId);
            m_wsgClient.Operations.UnlockResponse(packageId.BentleyConnectKey,
                packageId.Id, responseId, null);
            }

        public void Acknowledge(ILogContext logScope, PackageId packageId)
            {
            logScope.Log("Client.Operations.AcknowledgeIncomingPackage ({0})", packageId);
            m_wsgClient.Operations.AcknowledgeIncomingPackage(packageId.BentleyConnectKey,
                packageId.Id);
            }

        public void AcknowledgeSubmittal(ILogContext logScope, PackageId packageId,
            out IEnumerable<PWTrRecipient> recipients)
            {
            // Acknowledges first and reloads afterwards, so the returned recipients reflect the
            // acknowledgement as the server records it. A reload that finds no package throws.
            logScope.Log("Client.Operations.AcknowledgeIncomingPackage ({0})", packageId);
            m_wsgClient.Operations.AcknowledgeIncomingPackage(packageId.BentleyConnectKey, packageId.Id);

            var packageResponse = GetIncomingPackage(logScope, packageId);
            var package = packageResponse.Package;
            if (null == package)
                {
                throw new Exception(Resources.ErrorPackageNotFound);
                }

            var transmittal = new PWIncomingTransmittal(
                packageId.BentleyConnectKey,
                package,
                CurrentUser);

            // return the updated list of recipients
            recipients = transmittal.Recipients;
            }

        public void RejectPackage(ILogContext logScope, PackageId packageId, string comments)
            {
            logScope.Log("Client.Operations.Reject ({0})", packageId);
            m_wsgClient.Operations.Reject(packageId.BentleyConnectKey, packageId.Id, comments);
            }

        public IEnumerable<PWRFIResponse> SendRFIResponse(ILogContext logScope, PackageId rfiUri, Guid responseId)
            {
            // Sends the answer, then reloads the RFI and returns all of its responses, not just
            // the one sent. RequestAnswerReview, CancelAnswerReviewRequest and
            // SendQuestionAnswerReviewResponse follow the same reload pattern.
            logScope.Log("Client.Operations.SendQuestionAnswer ({0}, {1})", rfiUri, responseId);
            m_wsgClient.Operations.SendQuestionAnswer(rfiUri.BentleyConnectKey, responseId);

            var rfi = GetSubmittalRFI(logScope, rfiUri);
            return rfi.Responses;
            }

        public IEnumerable<PWRFIResponse> RequestAnswerReview(ILogContext logScope, PackageId rfiUri, Guid responseId,
            Guid reviewerId, string requestComment)
            {
            logScope.Log("Client.Operations.SendQuestionAnswer ({0}, {1}, {2})", rfiUri, responseId, reviewerId);
            m_wsgClient.Operations.RequestAnswerReviewOperation.Execute(rfiUri.BentleyConnectKey, responseId,
                reviewerId, requestComment);

            var rfi = GetSubmittalRFI(logScope, rfiUri);
            return rfi.Responses;
            }

        public IEnumerable<PWRFIResponse> CancelAnswerReviewRequest(ILogContext logScope, PackageId rfiUri, Guid responseId)
            {
            logScope.Log("Client.Operations.CancelAnswerReviewRequestOperation.Execute ({0}, {1})", rfiUri, responseId);
            m_wsgClient.Operations.CancelAnswerReviewRequestOperation.Execute(rfiUri.BentleyConnectKey, responseId);

            var rfi = GetSubmittalRFI(logScope, rfiUri);
            return rfi.Responses;
            }

        public IEnumerable<PWRFIResponse> SendQuestionAnswerReviewResponse(ILogContext logScope, PackageId rfiUri,
            Guid responseId, bool accept,
            string responseComment)
            {
            // accept true sends Approved and false sends Declined. This method offers no other
            // outcome.
            TR.Operations.SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus status =
                accept
                    ? TR.Operations.SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus.Approved
                    : TR.Operations.SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus.Declined;

            logScope.Log("Client.Operations.SendQuestionAnswerReviewResponseOperation.Execute ({0}, {1})", rfiUri,
                responseId);
            m_wsgClient.Operations.SendQuestionAnswerReviewResponseOperation.Execute(rfiUri.BentleyConnectKey, responseId,
                status, responseComment);

            var rfi = GetSubmittalRFI(logScope, rfiUri);
            return rfi.Responses;
            }

        public IEnumerable<PWRFIResponse> SaveRFIResponse(ILogContext logScope, PackageId rfiUri, PWRFIResponse response)
            {
            // Saves the response under the RFI's repository key, then returns the reloaded
            // responses.
            SaveRFISubmittalResponse(logScope, rfiUri.BentleyConnectKey, response);
            var rfi = GetSubmittalRFI(logScope, rfiUri);
            return rfi.Responses;
            }

        /// <summary>
        /// Collects the attachment changes of one RFI answer and uploads any ProjectWise
        /// attachments. It then saves the answer and sends file bindings last, and only when a
        /// ProjectWise attachment was uploaded.
        /// </summary>
        private void SaveRFISubmittalResponse(ILogContext logScope, string repositoryId, PWRFIResponse response)
            {
            Datasource pwDatasource = null;
            var attachmentsToAdd = new List<TROpModel.AttachmentToAdd>();
            var attachmentsToRemove = new List<TROpModel.AttachmentToRemove>();
            string uploadDirectory = null;
            var createRequests = new TROpModel.SaveFileBindingsRequest();

            // go through each attachment state to find out which needs to remove/add
            foreach (var attachment in response.Attachments)
            {
                // Attachments in state None are unchanged and skipped. Only Added and Removed
                // produce work.
                if (attachment.State != PWAttachmentState.None)
                {
                    // process added attachment
                    if (attachment.State == PWAttachmentState.Added)
                    {
                        // pw attachment must be added to STS and include in create request
                        if (attachment.PWAttachmentGuid != Guid.Empty)
                        {
                            // initialize new pw datasource
                            if (pwDatasource == null)
                            {
                                // Opened on the first ProjectWise attachment and reused for all
                                // later ones.
                                pwDatasource = GetActiveProjectWiseDatasource();
                            }

                            // uploadDirectory is passed by ref, so a working directory set by one
                            // upload is reused by the next. It is removed after the loop.
                            var fileId = Helpers.FileUploader.UploadAttachment(logScope, m_wsgClient, repositoryId, pwDatasource,
                                attachment.PWAttachmentGuid, 200 * 1024 * 1024, ref uploadDirectory);
                            // The uploaded file id replaces FileInstanceId, so the add entry
                            // refers to the new copy. An Added attachment without a ProjectWise
                            // guid keeps the FileInstanceId it already has.
                            attachment.FileInstanceId = fileId;

                            // Records a binding from the uploaded file to its ProjectWise document
                            // guid and sequence number. Bindings are sent only after the answer is
                            // saved.
                            createRequests.AddCreateRequest(fileId, attachment.PWAttachmentGuid.ToString(),
                                BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal, true, attachment.PwSequenceNo);
                        }

                        attachmentsToAdd.Add(new TROpModel.AttachmentToAdd()
                        {
                            FileId = attachment.FileInstanceId
                        });
                    }

                    // process removed attachment
                    if (attachment.State == PWAttachmentState.Removed)
                    {
                        // Removal is keyed by FileId, not by FileInstanceId.
                        attachmentsToRemove.Add(new TROpModel.AttachmentToRemove()
                        {
                            IncomingRFIQuestionRecipientAnswerFileId = attachment.FileId
                        });
                    }
                }
            }

            try
            {
                // Deleting the working directory is best effort. The empty catch means a cleanup
                // failure never stops the save.
                if (uploadDirectory is string && !string.IsNullOrEmpty(uploadDirectory))
                {
                    Directory.Delete(uploadDirectory, recursive: true);
                }
            }
            catch
            {
            }

            {
                // save custom attributes
                ICollection<TROpModel.Property> customProperties = null;
                // Custom properties stay null when the response carries none.
                if (response.CustomAttributes != null)
                {
                    customProperties = RFIUpdater.PrepareCustomPropertiesForSave(response.CustomAttributes);
                }

                logScope.Log("Client.Operations.SaveQuestionAnswer ({0}, {1})", repositoryId, response.Id);

                // The bool argument is true only for answer type Yes, and every other type sends
                // false.
                m_wsgClient.Operations.SaveQuestionAnswer(repositoryId, response.Id, response.Text,
                    response.Type == BRIRIBEX.Model.Enum.PackageQuestionAnswerType.Yes,
                    attachmentsToAdd, attachmentsToRemove, customProperties);

                // Skipped when nothing came from ProjectWise, so an answer without ProjectWise
                // attachments makes a single call.
                if (createRequests.CreateRequests.Count > 0)
                {
                    logScope.Log("Client.Operations.SaveFileBindings ({0})", repositoryId);
                    m_wsgClient.Operations.SaveFileBindings(repositoryId, createRequests);
                }
            }
        }

        /// <summary>
        /// Unlike SendResponses, this returns only the current user's responses, or null when the
        /// reload has none for CurrentUser.
        /// </summary>
        public IEnumerable<PWDocResponse> SaveResponses(ILogContext logScope, PackageId transmittalUri,
            PWDocResponse[] responses, TROpModel.ForwardedResponseCommitment[] forwardedResponseCommitments)
            {
            SaveSubmittalResponses(logScope, transmittalUri, responses, forwardedResponseCommitments);

            IEnumerable<PWDocResponse> outcome;
            GetIncomingResponses(logScope, transmittalUri).TryGetValue(CurrentUser, out outcome);
            return outcome;
            }

        /// <summary>
        /// Handles attachments as SaveRFISubmittalResponse does, repeated for each response, and
        /// additionally covers local files. An Added attachment with neither a ProjectWise guid nor
        /// a file instance id is uploaded from UploadedPath.
        /// </summary>
        private void SaveSubmittalResponses(ILogContext logScope, PackageId transmittalUri, PWDocResponse[] responses,
            TROpModel.ForwardedResponseCommitment[] forwardedResponseCommitments)
            {
            Datasource pwDatasource = null;
            var attachmentsToAdd = new List<TR.Operations.ResponseChangeSet>();
            var responseChanges = new List<TR.Operations.ResponseChangeSet>();
            var attachmentsToRemove = new List<TR.Operations.ResponseChangeSet>();
            var createFileBindingsRequest = new TR.Operations.SaveFileBindingsRequest();
            string uploadDirectory = null;
            foreach (var response in responses)
            {
                // go through each attachment state to find out which needs to remove/add
                foreach (var attachment in response.Attachments)
                {
                    if (attachment.State != PWAttachmentState.None)
                    {
                        // process added attachment
                        if (attachment.State == PWAttachmentState.Added)
                        {
                            // pw attachment must be added to STS and include in create request
                            if (attachment.PWAttachmentGuid != Guid.Empty)
                            {
                                    // initialize new pw datasource
                                    if (pwDatasource == null)
                                    {
                                        pwDatasource = GetActiveProjectWiseDatasource();
                                    }

                                var fileId = Helpers.FileUploader.UploadAttachment(logScope, m_wsgClient, transmittalUri.BentleyConnectKey, pwDatasource,
                                    attachment.PWAttachmentGuid, 200 * 1024 * 1024, ref uploadDirectory);
                                attachment.FileInstanceId = fileId;
                                createFileBindingsRequest.AddCreateRequest(fileId, attachment.PWAttachmentGuid.ToString(), BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal, true, attachment.PwSequenceNo);
                            }
                            else if (attachment.FileInstanceId == Guid.Empty)
                                {
                                // Blocks on the upload. The file name sent is the last segment of
                                // UploadedPath.
                                attachment.FileInstanceId = FileUploader.UploadFile(logScope, m_wsgClient, transmittalUri.BentleyConnectKey, Path.GetFileName(attachment.UploadedPath), attachment.UploadedPath, 100 * 1024 * 1024).Result;
                            }

                            // Every Added attachment produces an add entry, so each binding
                            // request is accompanied by one and the Any() check below never drops
                            // bindings.
                            var toAdd = new TR.Operations.ResponseChangeSet() { Id = response.ResponseId, Attachment = attachment.FileInstanceId };
                            attachmentsToAdd.Add(toAdd);
                            }

                        // process removed attachment
                        else if (attachment.State == PWAttachmentState.Removed)
                            {
                            var toRemove = new TR.Operations.ResponseChangeSet() { Id = response.ResponseId, Attachment = attachment.FileId };
                            attachmentsToRemove.Add(toRemove);
                            }
                        }
                    }

                // Comment and response type are sent only for responses without a ResponseDate.
                // Dated responses contribute attachment changes only.
                if (null == response.ResponseDate) {
                    var responseChange = new TR.Operations.ResponseChangeSet() { Id = response.ResponseId, Comment = response.Comment, ResponseTypeId = response.Response.Id };
                    responseChanges.Add(responseChange);
                    }
                }

            try
            {
                if (uploadDirectory is string && !string.IsNullOrEmpty(uploadDirectory))
                {
                    Directory.Delete(uploadDirectory, recursive: true);
                }
            }
            catch
            {
            }

            // No server call is made when nothing changed. When something did, bindings are sent
            // before SaveResponses.
            if (attachmentsToAdd.Any() || responseChanges.Any() || attachmentsToRemove.Any())
                {
                if (createFileBindingsRequest.CreateRequests.Count > 0)
                    {
                    logScope.Log("Client.Operations.SaveFileBindings ({0}, {1})", transmittalUri.BentleyConnectKey, createFileBindingsRequest.CreateRequests.Count);
                    m_wsgClient.Operations.SaveFileBindings(transmittalUri.BentleyConnectKey,
                     createFileBindingsRequest);
                }

                logScope.Log("Client.Operations.SaveResponses ({0})", transmittalUri);
                m_wsgClient.Operations.SaveResponses(transmittalUri.BentleyConnectKey, transmittalUri.Id,
                    attachmentsToAdd, attachmentsToRemove, responseChanges, forwardedResponseCommitments);
                }
            }

        public Dictionary<string, IEnumerable<PWDocResponse>> SendResponses(ILogContext logScope,
            PackageId transmittalUri,
            PWDocResponse[] responses, TROpModel.ForwardedResponseCommitment[] forwardedResponseCommitments)
            {
            // Saves first, then sends every passed response id, including ones without changes.
            // Returns the whole reloaded dictionary for all recipients.
            SaveSubmittalResponses(logScope, transmittalUri, responses, forwardedResponseCommitments);

            logScope.Log("Client.Operations.SendResponses ({0})", transmittalUri);
            m_wsgClient.Operations.SendResponses(transmittalUri.BentleyConnectKey, transmittalUri.Id,
                responses.Select(r => r.ResponseId), null);

            return GetIncomingResponses(logScope, transmittalUri);
            }

        #endregion Submittal responses and attachments

        public void GetSubmittalRecipientsAndResponses(ILogContext logScope, PackageId transmittalUri,
            out IEnumerable<PWTrRecipient> recipients,
            out Dictionary<string, IEnumerable<PWDocResponse>> responses)
            {
            // Builds both the recipients and the response dictionary from a single package load,
            // taking emails from each recipient's Person. A missing package throws.
            var packageResponse = GetIncomingPackage(logScope, transmittalUri);
            var package = packageResponse.Package;
            if (null == package)
                {
                throw new Exception(Resources.ErrorPackageNotFound);
                }

            var transmittal = new PWIncomingTransmittal(
                transmittalUri.BentleyConnectKey,
                package,
                CurrentUser);

            recipients = transmittal.Recipients;
            responses = PWDocResponse.ConvertIncomingResponses(
                transmittal,
                transmittal.Recipients.Select(r => r.Person.Email));
            }

        public void GetSubmittalRFIRecipientsAndResponses(ILogContext logScope, PackageId rfiUri,
            out PWTrRecipient mainRecipient, out IEnumerable<PWTrRecipient> advisoryRecipients, out IEnumerable<PWRFIResponse> responses)
            {
            // RFI response
            var rfi = GetSubmittalRFI(logScope, rfiUri);
            // All three outputs come from one RFI load.
            mainRecipient = rfi.MainRecipient;
            advisoryRecipients = rfi.AdvisoryRecipients;
            responses = rfi.Responses;
            }

        protected virtual DateTime? GetLastSyncTime(Datasource ds, ObjectId pwProjectId)
            {
            // Doubles every single quote, so the persistent id stays inside the quoted SQL
            // literal.
            var projectGuid = string.Format("{0}", pwProjectId.PersistentId).Replace("'", "''");
            // Reads the stored value from dms_projprop for this project's row with class
            // PWDM_LAST_SYNC_TIME_GUID and property id 1.
            var r = ds.SQL.Select($@"select o_stringval
                                                    from dms_projprop
                                                    where o_projguid = '{projectGuid}' and o_classguid = '{PWDM_LAST_SYNC_TIME_GUID}' and o_propid = 1");

            // More than one matching row throws with the multiple-records message.
            if (r.Length > 1)
            {
                throw new Exception(Properties.Resources.TransmittalLibrary_GetBCProjectId_Multiple_records_were_found);
            }

            var rec = r.FirstOrDefault();
            // No row, or an empty value, returns null.
            if (rec == null || string.IsNullOrEmpty((string)rec.Values[0].Data))
            {
                return null;
            }

            // The value must match yyyy.MM.dd HH:mm:ss exactly under the invariant culture, and
            // any other form throws FormatException.
            return DateTime.ParseExact(rec.Values[0].Data.ToString(), "yyyy.MM.dd HH:mm:ss", CultureInfo.InvariantCulture);
        }
    }
}
