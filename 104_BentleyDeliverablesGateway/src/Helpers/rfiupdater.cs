/*
 * Builds draft-save requests for outgoing RFI packages from a PWRFI model and sends them to the
 * repository. Update and Create both convert the model with RFIFrom and take standard fields and
 * templatable properties from the custom attributes via PrepareCustomProperties. They then add
 * question, attachment and recipient changes to one SaveRfiDraftRequest before a single
 * SaveRfiDraft call. ProjectWise-backed attachments are uploaded and their file bindings saved
 * inside UpdateQuestion, before that draft save. Afterwards both methods re-read the package and
 * project attributes in one multi-request scope and return a new PWRFI built from the server
 * response.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using static BTSTypes.Operations;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Newtonsoft.Json;
using OutgoingRFI = BTSTypes.OutgoingRFI;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class RFIUpdater
    {
        /// <summary>
        /// Holds the standard question fields copied from the incoming model;
        /// ProcessStandardTemplateAttribute may overwrite them from custom attribute values before
        /// they are written into the question and the package classification label.
        /// </summary>
        internal class PWRfiStandardAttributes
        {
            internal PWRfiStandardAttributes(PWRFI original)
            {
                QuestionPriority = original.QuestionPriority;
                Classification = original.Classification;
                FoundBy = original.FoundBy;
                FoundDate = original.FoundDate;
                Question = original.Question;
            }

            public string Question { get; internal set; }

            public PackageQuestionPriority QuestionPriority { get; internal set; }

            public string Classification { get; internal set; }

            public string FoundBy { get; internal set; }

            public DateTime? FoundDate { get; internal set; }
        }
        
        #region RecipientsUpdate

        /// <summary>
        /// Taken from the server's Repository; it carries the SaveFileBindings and SaveRfiDraft
        /// calls and the package and project reads that follow.
        /// </summary>
        readonly IRepository m_wsgClient;
        readonly ITransmittalLibrary m_server;
        
        public RFIUpdater(ITransmittalLibrary server)
        {
            m_wsgClient = server.Repository;
            m_server = server;
        }

        /// <summary>
        /// Adds recipient changes to the request as a diff of old against new. A stored old main
        /// recipient (non-empty Id) is deleted when the new one is null or has a different Id. The
        /// new main recipient is added as Responder only when it has an email and differs from the
        /// old one. Each Person.Membership used must have at least one entry, because First()
        /// supplies the role title.
        /// </summary>
        void UpdateRecipients(PWTrRecipient oldMainRecipient, IEnumerable<PWTrRecipient> oldCCRecipients, PWTrRecipient newMainRecipient, IEnumerable<PWTrRecipient> newCCRecipients, SaveRfiDraftRequest saveRFIDraftRequest)
        {
            if (oldMainRecipient != null && Guid.Empty != oldMainRecipient.Id)
            {
                if (newMainRecipient == null || oldMainRecipient.Id != newMainRecipient.Id)
                {
                    saveRFIDraftRequest.AddRecipientToDelete(oldMainRecipient.Id);
                }
            }

            if (newMainRecipient != null && !string.IsNullOrEmpty(newMainRecipient.Person.Email))
            {
                if (oldMainRecipient == null || Guid.Empty == oldMainRecipient.Id || oldMainRecipient.Id != newMainRecipient.Id)
                {
                    saveRFIDraftRequest.Recipients.Add(new DraftRfiRecipient
                        {
                            RecipientType = RFIRecipientType.Responder,
                            PersonEmail = newMainRecipient.Person.Email,
                            PersonRole = newMainRecipient.Person.Role,
                            PersonRoleTitle = newMainRecipient.Person.Membership.First().JobTitle,
                            ProjectLinkId = (newMainRecipient.Person.ProjectLinkId.HasValue && Guid.Empty != newMainRecipient.Person.ProjectLinkId) ? newMainRecipient.Person.ProjectLinkId.Value : null as Guid?,
                            LinkInviteId = (newMainRecipient.Person.LinkInviteId.HasValue && Guid.Empty != newMainRecipient.Person.LinkInviteId) ? newMainRecipient.Person.LinkInviteId.Value : null as Guid?
                        }
                    );
                }
            }
            // newCCRecipients must not be null; it is materialized once because it is enumerated
            // twice, by Except and by the loop.
            PWTrRecipient[] newRecipientsArray = newCCRecipients as PWTrRecipient[] ?? newCCRecipients.ToArray();
            if (oldCCRecipients != null)
            {
                // Stored old CC recipients not present in the new list, as judged by
                // ObjectGuidComparer, are deleted. Example: old Ids {A, B} and new entries {B,
                // empty Id} mark only A for deletion.
                saveRFIDraftRequest.AddRecipientsToDelete(oldCCRecipients.Where(x => Guid.Empty != x.Id).Except(newRecipientsArray, new ObjectGuidComparer()).Select(x => x.Id));
            }

            foreach (PWTrRecipient newRecipient in newRecipientsArray)
            {
                var draftRecipient = new DraftRfiRecipient { RecipientType = RFIRecipientType.Observer };
                // A CC recipient with an Id is already stored on the draft, so only entries with
                // an empty Id are added as Observers.
                if (Guid.Empty != newRecipient.Id)
                {
                    continue;
                }
                draftRecipient.PersonEmail = newRecipient.Person.Email;
                draftRecipient.PersonRole = newRecipient.Person.Role;
                draftRecipient.PersonRoleTitle = newRecipient.Person.Membership.First().JobTitle;
                draftRecipient.ProjectLinkId = (newRecipient.Person.ProjectLinkId.HasValue && Guid.Empty != newRecipient.Person.ProjectLinkId) ? newRecipient.Person.ProjectLinkId.Value : null as Guid?;
                draftRecipient.LinkInviteId = (newRecipient.Person.LinkInviteId.HasValue && Guid.Empty != newRecipient.Person.LinkInviteId) ? newRecipient.Person.LinkInviteId.Value : null as Guid?;
                saveRFIDraftRequest.Recipients.Add(draftRecipient);
            }
        }
        #endregion // Recipients

        #region Question & Attachments

        /// <summary>
        /// A non-empty questionId edits that existing question. Guid.Empty creates a new question
        /// instead.
        /// </summary>
        void UpdateQuestion(ILogContext logScope, string repositoryId, Guid questionId, PWRfiStandardAttributes rfi, SaveRfiDraftRequest saveRFIDraftRequest, IEnumerable<PWRFIAttachment> attachments)
        {
            if (questionId != Guid.Empty)
            {
                saveRFIDraftRequest.QuestionsToEdit.Add(new DraftQuestionToEdit
                {
                    Id = questionId,
                    FoundDate = rfi.FoundDate,
                    FoundBy = rfi.FoundBy,
                    Priority = rfi.QuestionPriority,
                    Text = rfi.Question
                });
            }
            else
            {
                // The Id is generated here rather than by the server, so that UpdateAttachments
                // can link each attachment to this question within the same request.
                questionId = Guid.NewGuid();
                saveRFIDraftRequest.Questions.Add(new DraftQuestion
                {
                    Id = questionId,
                    FoundDate = rfi.FoundDate,
                    FoundBy = rfi.FoundBy,
                    Priority = rfi.QuestionPriority,
                    Text = rfi.Question
                });
            }

            UpdateAttachments(logScope, repositoryId, questionId, attachments, saveRFIDraftRequest);
        }

        /// <summary>
        /// Removed attachments are marked for deletion. Every Added attachment is linked to the
        /// question. An Added attachment with no FileUri but a ProjectWise document Guid is first
        /// uploaded, and its Id is replaced by the uploaded file's Id. File bindings for the
        /// uploads are saved at once, so they exist before the caller saves the draft.
        /// </summary>
        void UpdateAttachments(ILogContext logScope, string repositoryId, Guid questionId, IEnumerable<PWRFIAttachment> attachments, SaveRfiDraftRequest saveRFIDraftRequest)
        {
            ProjectWise.Datasource datasource = null;
            string tmp = null;
            
            var attachArray = attachments as PWRFIAttachment[] ?? attachments.ToArray();
            saveRFIDraftRequest.AddAttachmentsToDelete(attachArray.Where(a => a.State == PWAttachmentState.Removed).Select(a=>a.Id));

            var saveFileBindingsRequest = new SaveFileBindingsRequest();
            foreach (var pwAttachment in attachArray.Where(a => a.State == PWAttachmentState.Added))
            {
                if (string.IsNullOrEmpty(pwAttachment.FileUri) && pwAttachment.PWAttachmentGuid != Guid.Empty)
                {
                    // The active ProjectWise datasource is opened only when the first upload needs
                    // it, then reused for the rest of the loop.
                    if (null == datasource)
                    {
                        datasource = ProjectWise.Datasource.CreateFromActive();
                    }
                    var pwDoc = datasource.Documents.Select(new ProjectWise.DocumentId(pwAttachment.PWAttachmentGuid));
                    // Casting to object makes this a plain reference comparison with null,
                    // bypassing any == operator overload on the document type.
                    if (null != (object)pwDoc)
                    {
                        // tmp is passed by reference so the upload can report a temporary folder,
                        // which is deleted after the loop.
                        pwAttachment.Id = FileUploader.UploadAttachment(logScope, m_server, repositoryId, datasource, pwAttachment.PWAttachmentGuid, 200 * 1024 * 1024, null, ref tmp);
                        saveFileBindingsRequest.AddCreateRequest(pwAttachment.Id, pwAttachment.PWAttachmentGuid.ToString(), FileSourceType.ProjectWiseExternal, true, pwAttachment.PwSequenceNo);
                    }
                }

                var draftAttachmentToAdd = new DraftAttachmentToAdd { Id = pwAttachment.Id, QuestionId = questionId };
                saveRFIDraftRequest.Attachments.Add(draftAttachmentToAdd);
            }

            // SaveFileBindings is called only when at least one attachment was uploaded.
            if (saveFileBindingsRequest.CreateRequests.Count > 0)
            {
                logScope.Log("Client.Operations.SaveFileBindings ({0})", repositoryId);
                m_wsgClient.Operations.SaveFileBindings(repositoryId, saveFileBindingsRequest);
            }

            //remove temporary folder
            try
            {
                // Any exception from deleting the temporary folder is caught and ignored, so
                // cleanup never stops the draft save.
                if (!string.IsNullOrEmpty(tmp))
                {
                    Directory.Delete(tmp, true);
                }
            }
            catch
            {
            }
        }
        #endregion // Question & Attachments

        /// <summary>
        /// Saves changes to an existing draft identified by newRFI.Id, which is required; oldRFI
        /// must not be null, because its recipients are the baseline for the diff. The project id
        /// is passed as null, and the classification passed to the request comes from the model
        /// directly.
        /// </summary>
        public PWRFI Update(ILogContext logScope, string repositoryId, PWRFI oldRFI, PWRFI newRFI, string currentUser)
        {
            if (!newRFI.Id.HasValue)
            {
                throw new ArgumentException("newRFI.Id");
            }

            var rfi = RFIFrom(newRFI);
            var saveRFIDraftRequest = new SaveRfiDraftRequest(newRFI.Id.Value, rfi.Name, null, rfi.ForwardedFromIncomingRfiId, newRFI.Comment, newRFI.Classification, 
                rfi.AcknowledgeDueActiveType, rfi.AcknowledgeDueDaysAfterIssue, rfi.ResponseDueActiveType, rfi.AcknowledgeDueDate, rfi.AcknowledgeDueReminderDaysCount, rfi.ResponseDueDaysAfterIssue,
                rfi.ResponseDueDate, rfi.ResponseDueReminderDaysCount, null) ;

            var attributes = new PWRfiStandardAttributes(newRFI);
            if (newRFI.Attributes != null)
            {
                // This call also writes standard attributes into attributes, so it must run before
                // UpdateQuestion reads them. The label is replaced here because a custom attribute
                // may have overridden the classification.
                saveRFIDraftRequest.TemplatableProperties = PrepareDraftCustomPropertiesForSave(newRFI.Attributes, attributes);
                saveRFIDraftRequest.Package.ClassificationLabel = attributes.Classification;
            }

            UpdateQuestion(logScope, repositoryId, newRFI.QuestionID, attributes, saveRFIDraftRequest, newRFI.Attachments);
            UpdateRecipients(oldRFI.MainRecipient, oldRFI.CCRecipients, newRFI.MainRecipient, newRFI.CCRecipients, saveRFIDraftRequest);
            logScope.Log("Client.Operations.SaveRfiDraft ({0})", repositoryId);
            m_wsgClient.Operations.SaveRfiDraft(repositoryId, saveRFIDraftRequest);
            
            //Make the change visible
            Guid rfiId = newRFI.Id.Value;
            // Package and project attributes are fetched together, so the returned PWRFI reflects
            // the state the server now holds.
            var rfiRequest = TransmittalLibrary.GetRFIPackage(m_wsgClient, PackageId.Create(repositoryId, rfiId));
            var projectRequest = ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, repositoryId);
            logScope.StartMultipleRequestScope("Get Package", rfiRequest, projectRequest).Execute(m_wsgClient);
            // Without project data, classifications are null and classification is treated as not
            // required.
            var project = projectRequest.GetResponseAsync().Result.FirstOrDefault();
            return PWRFI.From(repositoryId, logScope, rfiRequest.GetResponseAsync().Result, currentUser, ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, repositoryId, rfiRequest.GetResponseAsync().Result), project?.Classifications, project != null && project.IsClassificationRequired);
        }
        
        /// <summary>
        /// Guid.Empty as the draft Id asks the server to create a new draft. SaveRfiDraft returns
        /// the new Id, which is then used to read the package back. Storage settings here are
        /// looked up by projectId, not from the package response.
        /// </summary>
        public PWRFI Create(ILogContext logScope, string repositoryId, Guid projectId, PWRFI newRFI, string currentUser)
        {
            OutgoingRFI rfi = RFIFrom(newRFI);
            ICollection<DraftTemplatableProperty> templatableProperties = null;
            PWRfiStandardAttributes attributes = new PWRfiStandardAttributes(newRFI);
            if (newRFI.Attributes != null)
            {
                templatableProperties = PrepareDraftCustomPropertiesForSave(newRFI.Attributes, attributes);
            }

            var saveRFIDraftRequest = new SaveRfiDraftRequest(Guid.Empty, rfi.Name, projectId, rfi.ForwardedFromIncomingRfiId, newRFI.Comment, attributes.Classification, 
                                                                                rfi.AcknowledgeDueActiveType, rfi.AcknowledgeDueDaysAfterIssue, rfi.ResponseDueActiveType, rfi.AcknowledgeDueDate, 
                                                                                rfi.AcknowledgeDueReminderDaysCount, rfi.ResponseDueDaysAfterIssue, rfi.ResponseDueDate, rfi.ResponseDueReminderDaysCount, null);
            // Template type and id are sent only when a template was chosen; NoTemplate leaves the
            // request defaults.
            if (newRFI.TemplateType != DraftTemplateType.NoTemplate)
            {
                saveRFIDraftRequest.TemplateType = ConvertDraftTemplateType(newRFI.TemplateType);
                saveRFIDraftRequest.TemplateId = newRFI.TemplateGuid;
            }
            saveRFIDraftRequest.TemplatableProperties = templatableProperties;
            // Guid.Empty makes UpdateQuestion add a new question rather than edit one.
            UpdateQuestion(logScope, repositoryId, Guid.Empty, attributes, saveRFIDraftRequest, newRFI.Attachments);
            // With null old recipients, nothing is marked for deletion; all new recipients with an
            // email, or with an empty Id for CC, are added.
            UpdateRecipients(null, null, newRFI.MainRecipient, newRFI.CCRecipients, saveRFIDraftRequest);
            logScope.Log("Client.Operations.SaveRfiDraft ({0})", repositoryId);
            Guid guid = m_wsgClient.Operations.SaveRfiDraft(repositoryId, saveRFIDraftRequest);

            var rfiRequest = TransmittalLibrary.GetRFIPackage(m_wsgClient, PackageId.Create(repositoryId, guid));
            var projectRequest = ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, repositoryId);
            logScope.StartMultipleRequestScope("Get Package", rfiRequest, projectRequest).Execute(m_wsgClient);
            var project = projectRequest.GetResponseAsync().Result.FirstOrDefault();
            return PWRFI.From(repositoryId, logScope, rfiRequest.GetResponseAsync().Result, currentUser, ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, repositoryId, projectId), project?.Classifications, project != null && project.IsClassificationRequired);
        }

        /// <summary>
        /// Maps the model's template enum to the service enum one-to-one; any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        TemplateType ConvertDraftTemplateType(DraftTemplateType templateType)
        {
            switch (templateType)
            {
                case DraftTemplateType.CopyIncoming:
                    return TemplateType.CopyIncoming;
                case DraftTemplateType.CopyOutgoing:
                    return TemplateType.CopyOutgoing;
                case DraftTemplateType.NoTemplate:
                    return TemplateType.NoTemplate;
                default:
                    throw new ArgumentOutOfRangeException("templateType");
            }
        }


        /// <summary>
        /// Runs PrepareCustomProperties with a handler that writes standard attributes into newRFI
        /// as a side effect. It returns each templatable value paired with its property sequence
        /// number.
        /// </summary>
        internal static DraftTemplatableProperty[] PrepareDraftCustomPropertiesForSave(IEnumerable<PWRFIAttribute> customAttributes, PWRfiStandardAttributes newRFI)
        {
            return PrepareCustomProperties(customAttributes, (sequenceNumber, value) => ProcessStandardTemplateAttribute(newRFI, sequenceNumber, value))
                        .Select(pair => new DraftTemplatableProperty { PropertyTemplateSequenceNumber = pair.Value.Item2, Value = pair.Value.Item1 })
                        .ToArray();
        }

        /// <summary>
        /// Receives the negative sequence numbers that PrepareCustomProperties gives to standard
        /// RFI attributes. Numbers matching none of the four cases are ignored.
        /// </summary>
        private static void ProcessStandardTemplateAttribute(PWRfiStandardAttributes newRFI, int sequenceNumber, string value)
        {
            switch (sequenceNumber)
            {
                case (int)PWOutgoingRFIStandardProperties.Priority:
                {
                    // NOTE for the moment RFI priority is a free value, and therefore we will use the default value if we received an invalid result
                    int priority;
                    // An integer is cast to the priority enum without a range check; for example
                    // "3" becomes (PackageQuestionPriority)3, while "high" falls back to Medium.
                    if (int.TryParse(value, out priority))
                    {
                        newRFI.QuestionPriority = (PackageQuestionPriority)priority;
                    }
                    else
                    {
                        newRFI.QuestionPriority = PackageQuestionPriority.Medium; // NOTE Default is now Normal 2016/5/2
                    }
                    break;
                }
                    
                case (int)PWOutgoingRFIStandardProperties.Classification:
                    newRFI.Classification = value;
                    break;
                
                case (int)PWOutgoingRFIStandardProperties.FoundBy:
                    newRFI.FoundBy = value;
                    break;
                
                case (int)PWOutgoingRFIStandardProperties.FoundDate:
                {
                    // NOTE Bentley.ProjectWise.API.TimeRanged.TryParse() does not give any option to read time in a specific timezone, so Kind == Unspecified and we need to convert it into local time
                    DateTime time;
                    // The parsed time is treated as local and stored as UTC. Text that does not
                    // parse clears the found date to null.
                    if (DateTime.TryParse(value, out time))
                    {
                        newRFI.FoundDate = DateTime.SpecifyKind(time, DateTimeKind.Local).ToUniversalTime();
                    }
                    else
                    {
                        newRFI.FoundDate = null;
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Same decoding with a no-op handler, so standard attributes are dropped; each result is
        /// keyed by its template id.
        /// </summary>
        internal static Property[] PrepareCustomPropertiesForSave(IEnumerable<PWRFIAttribute> responseCustomAttributes)
        {
            return PrepareCustomProperties(responseCustomAttributes, (i, s) => {}).Select(pair => new Property() { TemplateId = pair.Key, Value = pair.Value.Item1 })
                                                                                  .ToArray();
        }

        /// <summary>
        /// Decodes each attribute's Id Guid: bytes 0–3 minus 50 give the sequence number, bytes 4–5
        /// mark a matrix row when positive, and bytes 6–7 give the data type. Attributes neither
        /// modified nor holding values are skipped. Example: a first int of 53 yields sequence 3, a
        /// template property; 48 yields -2, a standard attribute sent to the handler.
        /// </summary>
        internal static Dictionary<Guid, Tuple<string, int>> PrepareCustomProperties(IEnumerable<PWRFIAttribute> responseCustomAttributes, Action<int, string> standardPropertyHandler)
        {
            Guid currentTemplateId = Guid.Empty;
            int currentPropertySequenceNumber = -1;
            var matrixValues = new Dictionary<string, string>();
		    var properties = new Dictionary<Guid, Tuple<string, int>>();

		    foreach (var property in responseCustomAttributes)
		    {
		    	if (property.IsModified || property.Values.Any())
		    	{
                    // Guid.ToByteArray stores the first three Guid fields little-endian, so
                    // BitConverter reads them back as numbers on little-endian machines.
                    byte[] idExtractor = property.Id.ToByteArray();
                    int propertySequenceNumber = BitConverter.ToInt32(idExtractor, 0) - 50;

                    short propertyType = BitConverter.ToInt16(idExtractor, 6);

                    // Non-negative sequence numbers without a template id are dropped.
                    if (propertySequenceNumber < 0 || !property.HasTemplateId())
                    {
                        //Standard RFI attributes
                        if (propertySequenceNumber < 0)
                        {
                            standardPropertyHandler(propertySequenceNumber, property.Values.FirstOrDefault());
                        }
                    }
                    else
                    {
                        AttributeDataType propertyDataType = (AttributeDataType)propertyType;
                        // Matrix rows fill the entry keyed by their JustificationFilter, and only
                        // when that key was listed by the preceding ValueWithJustification
                        // attribute.
                        if (BitConverter.ToInt16(idExtractor, 4) > 0)
                        {
                            if (property.Values != null && property.Values.Length > 0 && matrixValues.ContainsKey(property.JustificationFilter))
                            {
                                matrixValues[property.JustificationFilter] = property.Values.First();
                            }
                        }
                        else if (propertyDataType == AttributeDataType.ValueWithJustification)
                        {
                            // Starts a new matrix; its keys are that attribute's values with blank
                            // entries. A later ValueWithJustification attribute replaces it, so
                            // only the last matrix reaches the result.
                            currentTemplateId = GetUniqueTemplateAttributeId(property.GetTemplateId(), propertySequenceNumber);
                            currentPropertySequenceNumber = propertySequenceNumber;
                            matrixValues = property.Values.ToDictionary(a => a, a => "");
                        }
                        else
                        {
                            var templateId = GetUniqueTemplateAttributeId(property.GetTemplateId(), propertySequenceNumber);
                            // A later attribute with the same template id overwrites the earlier
                            // entry.
                            properties[templateId] = new Tuple<string, int>(JsonConvert.SerializeObject(property.Values), propertySequenceNumber);
                        }
                    }
                }   
            }

            // Each matrix pair is serialized to a JSON string, and the list of those strings is
            // serialized again. Example: {"A": "x"} becomes a JSON array holding the string
            // {"Key":"A","Value":"x"}.
            if (Guid.Empty != currentTemplateId)
            {
                var matrix = matrixValues.Select(x => JsonConvert.SerializeObject(new KeyValuePair<string, string>(x.Key, x.Value)));
                properties[currentTemplateId] = new Tuple<string, int>(JsonConvert.SerializeObject(matrix), currentPropertySequenceNumber);
            }

            return properties;
        }

        /// <summary>
        /// Default template attributes have an empty template id, so a key is built from the
        /// sequence number instead. Example: sequence 3 gives 00000003-0000-0000-0000-000000000000.
        /// </summary>
        private static Guid GetUniqueTemplateAttributeId(Guid templateId, int sequenceNumber)
        {
            if (Guid.Empty == templateId)
            {
                //Default RFI templates values don't have a non null templateId
                return new Guid(sequenceNumber, 0, 0, new byte[8]);
            }
            else
            {
                return templateId;
            }
        }

        /// <summary>
        /// Copies subject, comment and due-date settings into an OutgoingRFI. A reminder day count
        /// of -1 becomes null, and an empty ForwardedFrom becomes null. Each due date uses a
        /// concrete date when one is set; otherwise it uses NumDays as a day count after issue.
        /// </summary>
        OutgoingRFI RFIFrom(PWRFI pwRFI)
        {
            var package = new OutgoingRFI()
            {
                ForwardedFromIncomingRfiId = (pwRFI.ForwardedFrom.HasValue && Guid.Empty != pwRFI.ForwardedFrom) ? pwRFI.ForwardedFrom.Value : null as Guid?,
                Name = pwRFI.Subject,
                Comment = pwRFI.Comment,
                AcknowledgeDueReminderDaysCount = pwRFI.AcknowledgementDueDate.ReminderNumDays == -1 ? null as int? : pwRFI.AcknowledgementDueDate.ReminderNumDays,
                ResponseDueReminderDaysCount = pwRFI.ResponseDueDate.ReminderNumDays == -1 ? null as int? : pwRFI.ResponseDueDate.ReminderNumDays
            };

            if (pwRFI.AcknowledgementDueDate.Date.HasValue )
            {
                //use DueDate
                package.AcknowledgeDueActiveType = ActiveDueDateType.ConcreteDate;
                package.AcknowledgeDueDate = pwRFI.AcknowledgementDueDate.Date;
            }
            else 
            {
                //use DaysAfterIssue
                package.AcknowledgeDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                package.AcknowledgeDueDaysAfterIssue = pwRFI.AcknowledgementDueDate.NumDays;
            }

            if (pwRFI.ResponseDueDate.Date.HasValue)
            {
                //use DueDate
                package.ResponseDueActiveType = ActiveDueDateType.ConcreteDate;
                package.ResponseDueDate = pwRFI.ResponseDueDate.Date;
            }
            else 
            {
                //use DaysAfterIssue
                package.ResponseDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                package.ResponseDueDaysAfterIssue = pwRFI.ResponseDueDate.NumDays;
            }

            return package;
        }
    }
}
