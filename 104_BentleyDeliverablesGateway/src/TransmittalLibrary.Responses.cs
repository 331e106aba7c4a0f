/*
 * Wraps the incoming-package and RFI response operations of the remote service. Each public method
 * logs its call, sends one operation or a batch of delete requests through m_wsgClient, and then
 * re-reads the package or RFI, so the caller gets the state after the change. Reviewer and advisor
 * ids become request items that can carry a consolidator, and saving an RFI answer uploads any
 * added attachments first. The SQL helpers work directly on a ProjectWise datasource: they read
 * and write a per-project last-sync time, and they map document GUIDs, batched by revision, to
 * environment tables and item numbers.
 */
using BTSTypes;
using static BTSTypes.Operations;
using BTSTypes.Operation.GetIncomingPackage;
using Bentley.Bts.Utilities;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Gateway.Helpers;
using ProjectWise;
using ProjectWise.SqlQuery;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.IO;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Text;
using WSGSharp;
using Bentley.Deliverables.Gateway.Properties;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        #region RFI
        /// <summary>
        /// Sends the added reviewers for the given responses in one call. It then reloads the
        /// package and returns only the current user's responses, or null if the reloaded
        /// dictionary has no entry for that user.
        /// </summary>
        public IEnumerable<PWDocResponse> AddAdditionalReviewers(ILogContext logScope, PackageId transmittalUri, IEnumerable<Guid> responseIds,
                                                                    DateTime dueDate, int dueReminderDays, string message, IEnumerable<Guid> reviewerIds, Guid? consolidatorId)
        {
            logScope.Log("Client.Operations.AddAdditionalReviewers ({0}, {1})", transmittalUri, dueDate);
            // Each reviewer becomes one item. The consolidator does not consolidate for itself:
            // for reviewers A and B with consolidator A, A gets a null consolidator and B gets A.
            // With no consolidatorId, every item gets null. The query is lazy and only runs at the
            // ToArray call below.
            IEnumerable<ResponseReviewer> additionalReviewers = reviewerIds.Select(r =>
                                                                  new ResponseReviewer
                                                                  {
                                                                      ParticipantId = r,
                                                                      ConsolidatorParticipantId = r == consolidatorId ? null : consolidatorId
                                                                  });
            try
            {
                this.m_wsgClient.Operations.AddAdditionalReviewersV2(transmittalUri.BentleyConnectKey, responseIds, dueDate, dueReminderDays, message, additionalReviewers.ToArray());
            }
            catch (Exception ex)
            {
                // Only failures of the add call itself are converted here. Errors from the reload
                // below pass through unchanged.
                throw ExceptionUnifier.Convert(ex);
            }
            IEnumerable<PWDocResponse> afterDistributionResponses;
            // The dictionary is keyed the same way as PWDocResponse.ConvertIncomingResponses keys
            // it, so the lookup uses CurrentUser. A missing key leaves afterDistributionResponses
            // null.
            this.GetIncomingResponses(logScope, transmittalUri).TryGetValue(this.CurrentUser, out afterDistributionResponses);
            return afterDistributionResponses;
        }

        /// <summary>
        /// Fetches the incoming package fresh and converts its responses into per-recipient groups,
        /// using the recipients' emails. A missing package raises the not-found resource message
        /// instead of returning an empty dictionary.
        /// </summary>
        protected Dictionary<string, IEnumerable<PWDocResponse>> GetIncomingResponses(ILogContext logScope, PackageId transmittalUri)
        {
            IncomingPackageInfo sourcePackage = GetIncomingPackage(logScope, transmittalUri).Package;
            if (sourcePackage == null)
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            return PWDocResponse.ConvertIncomingResponses(new PWIncomingTransmittal(transmittalUri.BentleyConnectKey, sourcePackage, this.CurrentUser), sourcePackage.Recipients.Select(r => r.PersonEmail));

        }

        public void DelegateIncomingPackageRecipient(ILogContext logScope, PackageId transmittalUri, Guid incomingPackageRecipientId, Guid projectParticipantId)
        {
            logScope.Log("Client.Operations.DelegateIncomingPackageRecipientOperation.Execute ({0}, {1}, {2})", transmittalUri, incomingPackageRecipientId, projectParticipantId);

            this.m_wsgClient.Operations.DelegateIncomingPackageRecipientOperation.Execute(transmittalUri.BentleyConnectKey, incomingPackageRecipientId, projectParticipantId);
        }

        /// <summary>
        /// Reloads the whole RFI and picks the one answer whose Id matches. An unknown id throws
        /// InvalidDataException, so callers never get null here.
        /// </summary>
        IEnumerable<PWRFIAdvisoryResponse> GetIncomingRFIAdvisoryResponses(ILogContext logScope, PackageId packageUri, Guid responseId)
        {
            PWRFIResponse response = GetSubmittalRFI(logScope, packageUri).Responses.FirstOrDefault(r => r.Id == responseId);
            if (response == null)
                throw new System.IO.InvalidDataException();
            return response.AdvisoryResponses;
        }

        public IEnumerable<PWRFIAdvisoryResponse> AddAdvisoryRecipients(ILogContext logScope, PackageId transmittalUri, Guid answerId,
                                                                   DateTime dueDate, int dueReminderDays, string message, IEnumerable<Guid> reviewerIds, Guid? consolidatorId)
        {

            // Same consolidator rule as for response reviewers: the advisor equal to
            // consolidatorId gets null, and every other advisor gets consolidatorId.
            IEnumerable<RfiAdvisor> anserAdvisors = reviewerIds.Select(r =>
                                                                    new RfiAdvisor
                                                                    {
                                                                        ParticipantId = r,
                                                                        ConsolidatorParticipantId = r == consolidatorId ? null : consolidatorId
                                                                    });
            logScope.Log("Client.Operations.AddAnswerAdvisorsV2 ({0}, {1})", transmittalUri, answerId);
            m_wsgClient.Operations.AddAnswerAdvisorsV2(transmittalUri.BentleyConnectKey, answerId, dueDate, dueReminderDays, message, anserAdvisors.ToArray());
            // The answerId doubles as the response id for the reload, so the returned list is that
            // answer's advisory responses after the add.
            return GetIncomingRFIAdvisoryResponses(logScope, transmittalUri, answerId);
        }

        public IEnumerable<PWDocResponse> RemoveAdditionalReviewers(ILogContext logScope, PackageId transmittalUri, IEnumerable<Guid> reviewerIds)
        {
            // Builds one delete request per reviewer id and wraps them in a single multi-request
            // scope. With no reviewer ids, the scope holds only the recipient request added below.
            IMultipleRequestContext context = logScope.StartMultipleRequestScope("Remove Additional",
                reviewerIds.Select(reviewerId => (m_wsgClient).IncomingPackageItemResponseAdditionalReviews.DeleteRequest(transmittalUri.BentleyConnectKey, reviewerId)).Cast<ICrudRequestMessage>().ToArray());

            var recipientRequest = GetIncomingPackageRecipientsRequest(this.m_wsgClient, transmittalUri);
            // The recipient request is queued after the deletes, so it runs in the same execution
            // as they do.
            context.Add(recipientRequest);

            // Sends every queued request together. The responses are then read again through a
            // separate package fetch.
            context.Execute(this.m_wsgClient);

            IEnumerable<PWDocResponse> afterDistributionResponses;
            this.GetIncomingResponses(logScope, transmittalUri).TryGetValue(this.CurrentUser, out afterDistributionResponses);
            return afterDistributionResponses;
        }

        public IEnumerable<PWRFIAdvisoryResponse> RemoveAdvisoryRecipients(ILogContext logScope, PackageId transmittalUri, Guid responseId, IEnumerable<Guid> reviewIDs)
        {
            // One delete request is built per advisory answer id. All of them run in a single
            // Execute before the answer's advisory list is reloaded.
            var contextDelete = logScope.StartMultipleRequestScope("Deleting advisory answers",
                reviewIDs.Select(reviewerId => (m_wsgClient).IncomingRfiQuestionRecipientAnswerAdvisoryAnswers.DeleteRequest(transmittalUri.BentleyConnectKey, reviewerId)).Cast<ICrudRequestMessage>().ToArray());

            contextDelete.Execute(m_wsgClient);
            return GetIncomingRFIAdvisoryResponses(logScope, transmittalUri, responseId);
        }

        #endregion

        public void Recall(ILogContext logScope, PackageId packageId, string reason)
        {
            logScope.Log("Client.Operations.Recall ({0})", packageId);
            this.m_wsgClient.Operations.Recall(packageId.BentleyConnectKey, packageId.Id, reason);
        }

        public void UnlockResponse(ILogContext logScope, PackageId packageId, Guid responseId)
        {
            logScope.Log("Client.Operations.UnlockResponse ({0}, {1})", packageId, responseId);
            this.m_wsgClient.Operations.UnlockResponse(packageId.BentleyConnectKey, packageId.Id, responseId);
        }
        public void Acknowledge(ILogContext logScope, PackageId packageId)
        {
            logScope.Log("Client.Operations.AcknowledgeIncomingPackage ({0})", packageId);
            this.m_wsgClient.Operations.AcknowledgeIncomingPackage(packageId.BentleyConnectKey, packageId.Id);
        }

        //Acknowledge function for submittals only
        public void AcknowledgeSubmittal(ILogContext logScope, PackageId packageId, out IEnumerable<PWTrRecipient> recipients)
        {
            // The package is acknowledged before it is fetched, so the recipients returned through
            // the out parameter reflect the acknowledgment.
            logScope.Log("Client.Operations.AcknowledgeIncomingPackage ({0})", packageId);
            this.m_wsgClient.Operations.AcknowledgeIncomingPackage(packageId.BentleyConnectKey, packageId.Id);
            IncomingPackageInfo sourcePackage = GetIncomingPackage(logScope, packageId).Package;
            if (sourcePackage == null)
                throw new Exception(Properties.Resources.ErrorPackageNotFound);

            // Recipients are read through PWIncomingTransmittal rather than straight from
            // sourcePackage, so they come out as PWTrRecipient objects.
            PWIncomingTransmittal pwTransmittal = new PWIncomingTransmittal(packageId.BentleyConnectKey, sourcePackage, this.CurrentUser);
            recipients = pwTransmittal.Recipients;
        }

        public void RejectPackage(ILogContext logScope, PackageId packageId, string comments)
        {
            logScope.Log("Client.Operations.Reject ({0})", packageId);
            this.m_wsgClient.Operations.Reject(packageId.BentleyConnectKey, packageId.Id, comments);
        }



        #region RFI
        /// <summary>
        /// Sends the answer, then returns every response of the RFI. The caller does not get just
        /// the one sent.
        /// </summary>
        public IEnumerable<PWRFIResponse> SendRFIResponse(ILogContext logScope, PackageId rfiUri, Guid responseId)
        {
            logScope.Log("Client.Operations.SendQuestionAnswer ({0}, {1})", rfiUri, responseId);

            m_wsgClient.Operations.SendQuestionAnswer(rfiUri.BentleyConnectKey, responseId);
            return GetSubmittalRFI(logScope, rfiUri).Responses;
        }

        public IEnumerable<PWRFIResponse> RequestAnswerReview(ILogContext logScope, PackageId rfiUri, Guid responseId, Guid reviewerId, string requestComment)
        {
            logScope.Log("Client.Operations.SendQuestionAnswer ({0}, {1}, {2})", rfiUri, responseId, reviewerId);
            this.m_wsgClient.Operations.RequestAnswerReviewOperation.Execute(rfiUri.BentleyConnectKey, responseId, reviewerId, requestComment);
            return GetSubmittalRFI(logScope, rfiUri).Responses;
        }

        public IEnumerable<PWRFIResponse> CancelAnswerReviewRequest(ILogContext logScope, PackageId rfiUri, Guid responseId)
        {
            logScope.Log("Client.Operations.CancelAnswerReviewRequestOperation.Execute ({0}, {1})", rfiUri, responseId);

            this.m_wsgClient.Operations.CancelAnswerReviewRequestOperation.Execute(rfiUri.BentleyConnectKey, responseId);
            return GetSubmittalRFI(logScope, rfiUri).Responses;
        }

        public IEnumerable<PWRFIResponse> SendQuestionAnswerReviewResponse(ILogContext logScope, PackageId rfiUri, Guid responseId, bool accept, String responseComment)
        {
            // The bool maps to exactly two statuses: true gives Accepted and false gives Rejected.
            SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus answerReviewStatus = accept ? SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus.Accepted :
                                                                                                            SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus.Rejected;
            logScope.Log("Client.Operations.SendQuestionAnswerReviewResponseOperation.Execute ({0}, {1})", rfiUri, responseId);

            this.m_wsgClient.Operations.SendQuestionAnswerReviewResponseOperation.Execute(rfiUri.BentleyConnectKey, responseId, answerReviewStatus, responseComment);
            return GetSubmittalRFI(logScope, rfiUri).Responses;
        }

        /// <summary>
        /// Persists the answer's text, attachments and custom attributes, then returns all
        /// responses reloaded from the RFI.
        /// </summary>
        public IEnumerable<PWRFIResponse> SaveRFIResponse(ILogContext logScope, PackageId rfiUri, PWRFIResponse response)
        {
            SaveRFISubmittalResponse(logScope, rfiUri.BentleyConnectKey, response);
            return GetSubmittalRFI(logScope, rfiUri).Responses;
        }

        /// <summary>
        /// Turns the attachment states into add and remove lists, uploads new files, saves the
        /// answer, and only then binds the uploaded files. Attachments in the Existing state are
        /// left out of both lists.
        /// </summary>
        private void SaveRFISubmittalResponse(ILogContext logScope, string repositoryId, PWRFIResponse response)
        {
            // The datasource is opened lazily, only when the first attachment needs an upload, and
            // is then reused for the rest.
            ProjectWise.Datasource ds = null;
            List<AttachmentToAdd> fileAttachmentsToAdd = new List<AttachmentToAdd>();
            List<AttachmentToRemove> attachmentsToRemove = new List<AttachmentToRemove>();
            // localPath is passed by ref to every upload, so the uploader can set and reuse one
            // local folder, which is deleted after the loop.
            string localPath = null;
            SaveFileBindingsRequest saveFileBindingsRequest = new SaveFileBindingsRequest();
            foreach (PWResponseAttachment attach in response.Attachments)
            {
                if (attach.State != PWAttachmentState.Existing)
                {
                    if (attach.State == PWAttachmentState.Added)
                    {
                        // An added attachment with an empty PWAttachmentGuid is not uploaded. Its
                        // existing FileInstanceId is added as it stands, and no binding is created
                        // for it.
                        if (attach.PWAttachmentGuid != Guid.Empty)
                        {
                            if (ds == null)
                            {
                                ds = GetActiveProjectWiseDatasource();
                            }
                            Guid newFileId = FileUploader.UploadAttachment(logScope, this, repositoryId, ds, attach.PWAttachmentGuid, 209715200, null, ref localPath);
                            // The new file id is stored on the attachment so that the add list
                            // below and the binding request point at the same file.
                            attach.FileInstanceId = newFileId;
                            saveFileBindingsRequest.AddCreateRequest(newFileId, attach.PWAttachmentGuid.ToString(), BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal, true, attach.PwSequenceNo);
                        }
                        fileAttachmentsToAdd.Add(new AttachmentToAdd { FileId = attach.FileInstanceId });
                    }
                    if (attach.State == PWAttachmentState.Removed)
                    {
                        attachmentsToRemove.Add(new AttachmentToRemove { IncomingRFIQuestionRecipientAnswerFileId = attach.FileId });
                    }
                }
            }
            try
            {
                // Cleanup is best effort. Any exception while deleting the folder is swallowed, so
                // a failed delete never stops the answer from being saved.
                if (!string.IsNullOrEmpty(localPath))
                {
                    Directory.Delete(localPath, true);
                }
            }
            catch
            { }
            // Custom properties stay null when the response has no attributes. Otherwise they are
            // converted by RFIUpdater before the save.
            ICollection<Property> customProperties = null;
            if (response.CustomAttributes != null)
            {
                customProperties = RFIUpdater.PrepareCustomPropertiesForSave(response.CustomAttributes);
            }
            logScope.Log("Client.Operations.SaveQuestionAnswer ({0}, {1})", repositoryId, response.Id);

            // The preliminary flag is true only when the response type is Preliminary. The last
            // argument is always an empty Guid array.
            this.m_wsgClient.Operations.SaveQuestionAnswer(repositoryId, response.Id, response.Text, response.Type == BRIRIBEX.Model.Enum.PackageQuestionAnswerType.Preliminary,
                                                    fileAttachmentsToAdd, attachmentsToRemove,
                                                    customProperties, new Guid[0]);
            // Bindings are saved after the answer and only when at least one file was uploaded in
            // the loop above.
            if (saveFileBindingsRequest.CreateRequests.Count > 0)
            {
                logScope.Log("Client.Operations.SaveFileBindings ({0})", repositoryId);
                m_wsgClient.Operations.SaveFileBindings(repositoryId, saveFileBindingsRequest);
            }
        }
        #endregion

        /// <summary>
        /// ResponseProcessor does the save. The method then returns only the current user's
        /// responses, which are null if that user has no entry.
        /// </summary>
        public IEnumerable<PWDocResponse> SaveResponses(ILogContext logScope, PackageId transmittalUri, PWDocResponse[] responses,
            ForwardedResponseCommitment[] forwardedResponseCommitments, IFileProgress progress)
        {
            ResponseProcessor sr = new ResponseProcessor(this, logScope, transmittalUri, progress);
            sr.Save(responses, forwardedResponseCommitments);
            IEnumerable<PWDocResponse> afterDistributionResponses;
            this.GetIncomingResponses(logScope, transmittalUri).TryGetValue(this.CurrentUser, out afterDistributionResponses);
            return afterDistributionResponses;
        }

        /// <summary>
        /// Unlike SaveResponses, this returns the full dictionary for every recipient after
        /// sending.
        /// </summary>
        public Dictionary<string, IEnumerable<PWDocResponse>> SendResponses(ILogContext logScope, PackageId transmittalUri, PWDocResponse[] responses,
            ForwardedResponseCommitment[] forwardedResponseCommitments, IFileProgress progress)
        {
            ResponseProcessor sr = new ResponseProcessor(this, logScope, transmittalUri, progress);
            sr.Send(responses, forwardedResponseCommitments);
            return GetIncomingResponses(logScope, transmittalUri);
        }

        /// <summary>
        /// Both out values come from one package fetch, so recipients and responses describe the
        /// same state. A missing package throws before either is set.
        /// </summary>
        public void GetSubmittalRecipientsAndResponses(ILogContext logScope, PackageId transmittalUri,
            out IEnumerable<PWTrRecipient> recipients, out Dictionary<string, IEnumerable<PWDocResponse>> responses)
        {
            IncomingPackageInfo sourcePackage = GetIncomingPackage(logScope, transmittalUri).Package;
            if (sourcePackage == null)
                throw new Exception(Properties.Resources.ErrorPackageNotFound);

            PWIncomingTransmittal pwTransmittal = new PWIncomingTransmittal(transmittalUri.BentleyConnectKey, sourcePackage, this.CurrentUser);
            recipients = pwTransmittal.Recipients;
            responses = PWDocResponse.ConvertIncomingResponses(pwTransmittal, pwTransmittal.Recipients.Select(r => r.Person.Email));
        }

        /// <summary>
        /// Reads the RFI once and splits it into the main recipient, the advisory recipients and
        /// the responses.
        /// </summary>
        public void GetSubmittalRFIRecipientsAndResponses(ILogContext logScope, PackageId rfiUri, out PWTrRecipient mainRecipient,
             out IEnumerable<PWTrRecipient> advisoryRecipients, out IEnumerable<PWRFIResponse> responses)
        {
            var rfiSub = GetSubmittalRFI(logScope, rfiUri);
            mainRecipient = rfiSub.MainRecipient;
            advisoryRecipients = rfiSub.AdvisoryRecipients;
            responses = rfiSub.Responses;
        }

        /// <summary>
        /// Reads the stored sync time of one project from dms_projprop. Placeholder {0} is the
        /// class GUID constant and {1} is the project's persistent id.
        /// </summary>
        protected virtual DateTime? GetLastSyncTime(Datasource ds, ObjectId pwProjectId)
        {
            ProjectWise.SqlQuery.Properties[] pwInfo = ds.SQL.Select(string.Format(@"select o_stringval
                                                    from dms_projprop
                                                    where o_projguid = '{1}' and o_classguid = '{0}' and o_propid = 1",
                                                    PWDM_LAST_SYNC_TIME_GUID, pwProjectId.PersistentId));

            // More than one matching row is treated as an error. Zero rows, or an empty value,
            // mean that no sync time has been stored.
            if (pwInfo.Length > 1)
                throw new Exception(Properties.Resources.TransmittalLibrary_GetBCProjectId_Multiple_records_were_found);
            if (pwInfo.Length == 0 || string.IsNullOrEmpty(pwInfo[0].Values[0].Data))
                return null;
            // The format must match the one SetLastSyncTime writes, and it is parsed with the
            // invariant culture, so a value written on one culture reads back on any other.
            return DateTime.ParseExact(pwInfo[0].Values[0].Data.ToString(), "yyyy.MM.dd HH:mm:ss",
                                                    System.Globalization.CultureInfo.InvariantCulture);
        }

        private void SetLastSyncTime(Datasource ds, ObjectId pwProjectId, DateTime dateTime, bool isOracle, bool create)
        {
            string paramSt = dateTime.ToString("yyyy.MM.dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
            // Four statement forms. With isOracle set, create gives a MERGE whose source selects
            // from dual, and no create gives a plain UPDATE. Without isOracle, create gives a
            // MERGE with no FROM, and no create gives an UPDATE ... FROM. Both MERGE forms insert
            // the row if it is missing, while the UPDATE forms change only an existing row.
            // Placeholders are {0} class GUID, {1} project id and {2} time string.
            string strSql = isOracle ? create ?
                @"Merge into dms_projprop A using (select '{1}' o_projguid, '{0}' as o_classguid, 1 as o_propid, '{2}' as o_stringval from dual)  B
                on (A.o_projguid = B.o_projguid and A.o_classguid = B.o_classguid and A.o_propid = B.o_propid)
                when matched then update set o_stringval = B.o_stringval
                when not matched then insert values(B.o_projguid, B.o_classguid, B.o_propid,0,0,B.o_stringval,'00000000-0000-0000-0000-000000000000');"
                : "update /*dont remove comment*/ dms_projprop set o_stringval = '{2}' where o_classguid = '{0}' and o_projguid = '{1}' and o_propid = 1;"
                : create ? @"Merge dms_projprop A using (select '{1}' o_projguid, '{0}' as o_classguid, 1 as o_propid, '{2}' as o_stringval)  B
                on A.o_projguid = B.o_projguid and A.o_classguid = B.o_classguid and A.o_propid = B.o_propid
                when matched then update set o_stringval = B.o_stringval
                when not matched then insert values(B.o_projguid, B.o_classguid, B.o_propid,0,0,B.o_stringval,'00000000-0000-0000-0000-000000000000');"
                                : "update A set o_stringval = '{2}' from dms_projprop A where o_classguid = '{0}' and o_projguid = '{1}' and o_propid = 1;";
            ds.SQL.Execute(string.Format(strSql, PWDM_LAST_SYNC_TIME_GUID, pwProjectId.PersistentId, paramSt));
        }

        /// <summary>
        /// Looks up one batch of document GUIDs that share one revision. Each matching row is filed
        /// under its table number in resultsMap as a DocInfo of project number, item number and
        /// response name.
        /// </summary>
        private void GetPwEnvTablesForDocsInternal(Datasource ds, string guidsString, int revision,
            List<PwDocsResponseStatus> docsStatus, Dictionary<int, List<DocInfo>> resultsMap)
        {
            // A document is matched by either its original GUID or its document GUID. The version
            // sequence is compared with revision minus 10000000: for example, revision 10000003
            // matches o_version_seq 3. Only projects with an environment number above 0 are
            // joined.
            string strSql = string.Format(@"select C.o_tabno, A.* from
(
select o_origguid doc_guid, o_projectno, o_itemno from dms_doc
where o_origguid in ({0}) and o_version_seq = {1}
union all
select o_docguid doc_guid, o_projectno, o_itemno from dms_doc
where o_docguid in ({0}) and o_version_seq = {1}
) A
   inner join dms_proj B on B.o_projectno = A.o_projectno
   inner join dms_env C on C.o_envno = B.o_envno
where B.o_envno > 0", guidsString, revision - 10000000);
            ProjectWise.SqlQuery.Properties[] propsArray = ds.SQL.Select(strSql);
            // BinarySearch below needs the list sorted with the same comparer, so the batch is
            // sorted in place first.
            docsStatus.Sort(s_docStatusComp);
            foreach (var curProp in propsArray)
            {
                // The columns are read by position: 0 is the table number, 1 the document GUID, 2
                // the project number and 3 the item number.
                int tableId = int.Parse(curProp.Values[0].Data);
                List<DocInfo> nestedId;
                if (!resultsMap.TryGetValue(tableId, out nestedId))
                {
                    nestedId = new List<DocInfo>();
                    resultsMap.Add(tableId, nestedId);
                }
                Guid pwGuid = Guid.Parse(curProp.Values[1].Data);
                // The probe carries this batch's revision, so a GUID is found only in its own
                // revision group. A row whose GUID has no status entry adds nothing, although its
                // table key has already been created.
                int indStatus = docsStatus.BinarySearch(new PwDocsResponseStatus { PwDocId = pwGuid, Revision = revision }, s_docStatusComp);
                if (indStatus >= 0)
                    nestedId.Add(new DocInfo(int.Parse(curProp.Values[2].Data), int.Parse(curProp.Values[3].Data), docsStatus[indStatus].RespName));
            }
        }

        /// <summary>
        /// Groups the documents by revision, because each query filters on a single version
        /// sequence. Each group is then sent in batches of at most 100 GUIDs, and all results go
        /// into one map keyed by table number.
        /// </summary>
        protected virtual Dictionary<int, List<DocInfo>> GetPwEnvTablesForDocs(Datasource ds, IEnumerable<PwDocsResponseStatus> pwDocGuids)
        {
            var results = new Dictionary<int, List<DocInfo>>();
            foreach (var revGroup in pwDocGuids.GroupBy(x => x.Revision))
            {
                int count = 0;
                StringBuilder sb = new StringBuilder();
                List<PwDocsResponseStatus> docsStatus = new List<PwDocsResponseStatus>();

                foreach (var item in revGroup)
                {
                    if (count > 0)
                        sb.Append(',');
                    sb.AppendFormat("'{0}'", item.PwDocId);
                    docsStatus.Add(item);
                    // A batch is flushed at 100 entries. For example, 250 documents of one
                    // revision run as batches of 100, 100 and 50.
                    if (++count == 100)
                    {
                        GetPwEnvTablesForDocsInternal(ds, sb.ToString(), revGroup.Key, docsStatus, results);
                        count = 0;
                        sb.Clear();
                        docsStatus.Clear();
                    }
                }
                // Flushes the remaining partial batch. A group whose size is an exact multiple of
                // 100 leaves count at 0 and adds no extra query.
                if (count > 0)
                {
                    GetPwEnvTablesForDocsInternal(ds, sb.ToString(), revGroup.Key, docsStatus, results);
                    sb.Clear();
                    docsStatus.Clear();
                }
            }
            return results;
        }

        /// <summary>
        /// Returns the number, name and column precision of each given table that has a column with
        /// this name and an SQL type of 10 or 13.
        /// </summary>
        protected virtual IEnumerable<TableInfo> GetPwEnvTablesInfo(Datasource ds, string columnName, IEnumerable<int> pwTabIds)
        {
            // Each table id is quoted as a string literal. For example, ids 4 and 7 give '4','7'.
            string ids = string.Join(",", pwTabIds.Select(x => $"'{x}'"));

            // The SQL runs as soon as the method is called, because Select is invoked when the
            // query is built. The TableInfo objects and their int parsing are only created when
            // the result is enumerated. Single quotes in columnName are doubled so the name stays
            // inside its literal.
            return from r in ds.SQL.Select(string.Format(@"select A.o_tabno, A.o_tabname, B.o_precision from dms_tabs A inner join dms_cols B
   on A.o_tabno = B.o_tabno
 where A.o_tabno in ({0}) and B.o_colname  = '{1}' and B.o_sqltype in (10, 13);", ids, columnName.Replace("'", "''")))
                   select new TableInfo(int.Parse(r.Values[0].Data), r.Values[1].Data, int.Parse(r.Values[2].Data));
        }
    }
}
