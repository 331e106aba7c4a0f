using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;
using BTSTypes.Operations.Criteria;
using Newtonsoft.Json;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Object providing query methods for BTS packages stored in a WSG repository.
    /// </summary>
    internal class RFIUpdater
    {
        /// <summary>
        /// Initialize the RFI updater
        /// </summary>
        /// <param name="wsgClient">The WSG client to be used for the lifetime of the updater.</param>
        public RFIUpdater(Repository wsgClient)
        {
            m_wsgClient = wsgClient;
        }

        private void UpdateRecipients(PWTrRecipient oldMainRecipient, IEnumerable<PWTrRecipient> oldCCRecipients, PWTrRecipient newMainRecipient, IEnumerable<PWTrRecipient> newCCRecipients, SaveRfiDraftRequest saveRFIDraftRequest)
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
                if (oldMainRecipient == null || Guid.Empty == oldMainRecipient.Id ||
                    oldMainRecipient.Id != newMainRecipient.Id)
                {
                    saveRFIDraftRequest.Recipients.Add(new DraftRfiRecipient
                    {
                        RecipientType = RFIRecipientType.Main,
                        PersonEmail = newMainRecipient.Person.Email,
                        PersonRole = newMainRecipient.Person.Role,
                        PersonRoleTitle = newMainRecipient.Person.Membership.First().JobTitle,
                        ProjectLinkId =
                            newMainRecipient.Person.ProjectLinkId.HasValue && Guid.Empty != newMainRecipient.Person.ProjectLinkId.Value
                                ? newMainRecipient.Person.ProjectLinkId.Value
                                : (Guid?) null,
                        LinkInviteId =
                            newMainRecipient.Person.LinkInviteId.HasValue && Guid.Empty != newMainRecipient.Person.LinkInviteId.Value
                                ? newMainRecipient.Person.LinkInviteId.Value
                                : (Guid?) null,
                    });
                }
            }
            IEnumerable<PWTrRecipient> newCCs = newCCRecipients as PWTrRecipient[] ?? newCCRecipients.ToArray();
            if (oldCCRecipients != null)
            {
                saveRFIDraftRequest.AddRecipientsToDelete(oldCCRecipients.Where(x => (Guid.Empty != x.Id))
                                                                         .Except(newCCs, new ObjectGuidComparer())
                                                                         .Select(x => x.Id));
            }
            foreach (var recipient in newCCs)
            {
                var request = new DraftRfiRecipient {RecipientType = RFIRecipientType.Copy};
                if (Guid.Empty != recipient.Id) continue; // already exists
                request.PersonEmail = recipient.Person.Email;
                request.PersonRole = recipient.Person.Role;
                request.PersonRoleTitle = recipient.Person.Membership.First().JobTitle;
                request.ProjectLinkId = recipient.Person.ProjectLinkId.HasValue && Guid.Empty != recipient.Person.ProjectLinkId.Value
                                            ? recipient.Person.ProjectLinkId.Value
                                            : (Guid?) null;
                request.LinkInviteId = recipient.Person.LinkInviteId.HasValue && Guid.Empty != recipient.Person.LinkInviteId.Value
                                            ? recipient.Person.LinkInviteId.Value
                                            : (Guid?)null;
                saveRFIDraftRequest.Recipients.Add(request);
            }
        }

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

        private void UpdateQuestion(ILogContext logScope, string repositoryId, Guid questionId, PWRfiStandardAttributes rfi, 
            SaveRfiDraftRequest saveRFIDraftRequest, IEnumerable<PWRFIAttachment> attachments)
        {
            if (Guid.Empty != questionId)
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
            // Upload attachments
            UpdateAttachments(logScope, repositoryId, questionId, attachments, saveRFIDraftRequest);
        }

        private void UpdateAttachments(ILogContext logScope, string repositoryId, Guid questionId, IEnumerable<PWRFIAttachment> attachments, SaveRfiDraftRequest saveRFIDraftRequest)
        {
            Datasource projectWiseConnection = null;
            string tempFolder = null;
            PWRFIAttachment[] pwRFIAttachments = attachments as PWRFIAttachment[] ?? attachments.ToArray();
            saveRFIDraftRequest.AddAttachmentsToDelete(
                pwRFIAttachments.Where(
                    a => a.State == PWAttachmentState.Removed).Select(a => a.Id));

            var saveFileBindingRequest = new SaveFileBindingsRequest();
            foreach (var attachment in pwRFIAttachments.Where(
                    a => a.State == PWAttachmentState.Added))
            {
                if (string.IsNullOrEmpty(attachment.FileUri) && attachment.PWAttachmentGuid != Guid.Empty)
                {
                    if (null == projectWiseConnection)
                    {
                        projectWiseConnection = Datasource.CreateFromActive();
                    }
                    var pwDocument = projectWiseConnection.Documents.Select(new DocumentId(attachment.PWAttachmentGuid));
                    if (null != pwDocument)
                    {
                        attachment.Id = FileUploader.UploadAttachment(logScope, m_wsgClient,
                                                                      repositoryId, projectWiseConnection,
                                                                      attachment.PWAttachmentGuid,
                                                                      209715200, ref tempFolder);
                        saveFileBindingRequest.AddCreateRequest(attachment.Id, attachment.PWAttachmentGuid.ToString(),
                                                                FileSourceType.ProjectWiseExternal,
                                                                true, attachment.PwSequenceNo);
                    }
                }

                var newAttachment = new DraftAttachmentToAdd
                {
                    Id = attachment.Id,
                    QuestionId = questionId
                };
                saveRFIDraftRequest.Attachments.Add(newAttachment);
            }
            if (saveFileBindingRequest.CreateRequests.Count > 0)
            {
                logScope.Log("Client.Operations.SaveFileBindings ({0})", repositoryId);
                m_wsgClient.Operations.SaveFileBindings(repositoryId, saveFileBindingRequest);
            }

            // CLEANUP of the temporary folder
            try
            {
                if (!string.IsNullOrEmpty(tempFolder))
                    Directory.Delete(tempFolder, true);
            }
            catch (Exception)
            {
                // do nothing if this error occurs, the OS will clean it up eventually 
            }
        }

        /// <summary>
        /// Performs the the REST API query to save the transmittal and create the rfi package in ProjectWise.
        /// </summary>
        public PWRFI Update(ILogContext logScope, string repositoryId, PWRFI oldRFI, PWRFI newRFI, string currentUser)
        {
            if (null == newRFI.Id)
                throw new ArgumentException("newRFI.Id");

            OutgoingRFI transmittal = RFIFrom(newRFI);
            var originalRFI = new PWRfiStandardAttributes(newRFI);
            
            var saveRFIDraftRequest = new SaveRfiDraftRequest(newRFI.Id.Value, transmittal.Name,
                                           forwardedFromIncomingRfiId: transmittal.ForwardedFromIncomingRfiId,
                                           description: newRFI.Comment,
                                           classification: newRFI.Classification,
                                           acknowledgeDueActiveType: transmittal.AcknowledgeDueActiveType, 
                                           acknowledgeDueInDaysAfterIssue: transmittal.AcknowledgeDueDaysAfterIssue,
                                           acknowledgeDueDate: transmittal.AcknowledgeDueDate, 
                                           acknowledgeDueReminderDaysCount: transmittal.AcknowledgeDueReminderDaysCount,
                                           responseDueActiveType: transmittal.ResponseDueActiveType,
                                           responseDueInDaysAfterIssue: transmittal.ResponseDueDaysAfterIssue,
                                           responseDueDate: transmittal.ResponseDueDate,
                                           responseDueReminderDaysCount: transmittal.ResponseDueReminderDaysCount);
            if (null != newRFI.Attributes)
            {
                saveRFIDraftRequest.TemplatableProperties = PrepareDraftCustomPropertiesForSave(newRFI.Attributes, originalRFI);
                saveRFIDraftRequest.Package.ClassificationLabel = originalRFI.Classification;
            }
            UpdateQuestion(logScope, repositoryId, newRFI.QuestionID, originalRFI, saveRFIDraftRequest, newRFI.Attachments);
            UpdateRecipients(oldRFI.MainRecipient, oldRFI.CCRecipients, newRFI.MainRecipient, newRFI.CCRecipients, saveRFIDraftRequest);

            logScope.Log("Client.Operations.SaveRfiDraft ({0})", repositoryId);
            m_wsgClient.Operations.SaveRfiDraft(repositoryId, saveRFIDraftRequest);

            // Get the generic package which was just created, so we can create the initial revision from it
            var incomingRFIRequest = TransmittalLibrary.GetRFIPackage(m_wsgClient,
                                                                      PackageId.Create(repositoryId,
                                                                                       newRFI.Id.Value));
            // Retrieve additional project information needed to convert from generic pkg to pw transmittal 
            var projectInfoRequest = ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, repositoryId);
            // Initiate the query
            var combinedRequest = logScope.StartMultipleRequestScope("Get Package", incomingRFIRequest, projectInfoRequest);
            combinedRequest.Execute(m_wsgClient);
            // Convert the project information to the appropriate data type
            Project project = projectInfoRequest.Response.FirstOrDefault();
            // Convert generic data structures to pw structures
            var pwRFI = PWRFI.From(
                repositoryId, logScope,
                incomingRFIRequest.Response,
                currentUser,
                ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, repositoryId,
                                                           incomingRFIRequest.Response),
                project == null ? null : project.Classifications,
                project != null && project.IsClassificationRequired);

            return pwRFI;
        }

        /// <summary>
        /// Performs the the REST API query to save the transmittal and create the rfi package in ProjectWise.
        /// </summary>
        public PWRFI Create(ILogContext logScope, string repositoryId, Guid projectId, PWRFI newRFI, string currentUser)
        {
            OutgoingRFI rfi = RFIFrom(newRFI);
            PWRfiStandardAttributes newRFIStandardProperties;

            DraftTemplatableProperty[] draftProperties = null;
            newRFIStandardProperties = new PWRfiStandardAttributes(newRFI);
            if (newRFI.Attributes != null)
            {
                draftProperties = PrepareDraftCustomPropertiesForSave(newRFI.Attributes, newRFIStandardProperties);
            }
            var newRequest = new SaveRfiDraftRequest(Guid.Empty, rfi.Name, projectId: projectId,
                                           forwardedFromIncomingRfiId: rfi.ForwardedFromIncomingRfiId,
                                           description: newRFI.Comment,
                                           classification: newRFIStandardProperties.Classification,
                                           acknowledgeDueActiveType: rfi.AcknowledgeDueActiveType,
                                           acknowledgeDueInDaysAfterIssue: rfi.AcknowledgeDueDaysAfterIssue,
                                           acknowledgeDueDate: rfi.AcknowledgeDueDate,
                                           acknowledgeDueReminderDaysCount: rfi.AcknowledgeDueReminderDaysCount,
                                           responseDueActiveType: rfi.ResponseDueActiveType,
                                           responseDueInDaysAfterIssue: rfi.ResponseDueDaysAfterIssue,
                                           responseDueDate: rfi.ResponseDueDate,
                                           responseDueReminderDaysCount: rfi.ResponseDueReminderDaysCount);

            if (DraftTemplateType.NoTemplate != newRFI.TemplateType)
            {
                newRequest.TemplateType = ConvertDraftTemplateType(newRFI.TemplateType);
                newRequest.TemplateId = newRFI.TemplateGuid;
            }
            newRequest.TemplatableProperties = draftProperties;

            UpdateQuestion(logScope, repositoryId, Guid.Empty, newRFIStandardProperties, newRequest, newRFI.Attachments);
            UpdateRecipients(null, null, newRFI.MainRecipient, newRFI.CCRecipients, newRequest);

            logScope.Log("Client.Operations.SaveRfiDraft ({0})", repositoryId);
            var newRFIGuid = m_wsgClient.Operations.SaveRfiDraft(repositoryId, newRequest);

            // Get the generic package which was just created, so we can create the initial revision from it
            var incomingRFIRequest = TransmittalLibrary.GetRFIPackage(m_wsgClient, PackageId.Create(repositoryId, newRFIGuid));
            // Retrieve additional project information needed to convert from generic pkg to pw transmittal 
            var projectInfoRequest = ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, repositoryId);
            // Initiate the query
            var combinedRequest = logScope.StartMultipleRequestScope("Get Package", incomingRFIRequest, projectInfoRequest);
            combinedRequest.Execute(m_wsgClient);
            // Convert the project information to the appropriate data type
            Project project = projectInfoRequest.Response.FirstOrDefault();
            // Convert generic data structures to pw structures
            var pwRFI = PWRFI.From(
                repositoryId, logScope,
                incomingRFIRequest.Response,
                currentUser,
                ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, repositoryId, projectId),
                project == null ? null : project.Classifications,
                project != null && project.IsClassificationRequired);

            return pwRFI;
        }

        private TemplateType ConvertDraftTemplateType(DraftTemplateType templateType)
        {
            switch (templateType)
            {
                case DraftTemplateType.CopyIncoming:
                    return TemplateType.Incoming;
                case DraftTemplateType.CopyOutgoing:
                    return TemplateType.Outgoing;
                case DraftTemplateType.NoTemplate:
                    return TemplateType.NoTemplate;
                default:
                    throw new ArgumentOutOfRangeException("templateType");
            }
        }

        internal static DraftTemplatableProperty[] PrepareDraftCustomPropertiesForSave(IEnumerable<PWRFIAttribute> customAttributes, PWRfiStandardAttributes newRFI)
        {
            var responseNamedValue = PrepareCustomProperties(customAttributes,
                      (i, s) => ProcessStandardTemplateAttribute(newRFI, i, s));
            return responseNamedValue.Select(pair => new DraftTemplatableProperty()
            {
                PropertyTemplateSequenceNumber = pair.Value.Item2,
                Value = pair.Value.Item1,
            }).ToArray();
        }

        private static void ProcessStandardTemplateAttribute(PWRfiStandardAttributes newRFI, int sequenceNumber, string value)
        {
            switch (sequenceNumber)
            {
                case -32: // QuestionPriority
                    int priority;
                    if (int.TryParse(value, out priority))
                        newRFI.QuestionPriority = (PackageQuestionPriority)priority;
                    else
                        newRFI.QuestionPriority = PackageQuestionPriority.Medium; 
                    break;
                case -40: // Classification
                    newRFI.Classification = value;
                    break;
                case -24:
                    newRFI.FoundBy = value;
                    break;
                case -16:
                    DateTime foundDate;
                    if (DateTime.TryParse(value, out foundDate))
                        newRFI.FoundDate = DateTime.SpecifyKind(foundDate, DateTimeKind.Local).ToUniversalTime();
                    else
                        newRFI.FoundDate = null;
                    break;
            }
        }

        /// <summary>
        /// Prepares a Property[] from the enumerable of PwRfiCustomAttribute.
        /// </summary>
        /// <param name="responseCustomAttributes"></param>
        /// <returns></returns>
        internal static BTSTypes.Operations.Property[] PrepareCustomPropertiesForSave(IEnumerable<PWRFIAttribute> responseCustomAttributes)
        {
            return PrepareCustomProperties(responseCustomAttributes, (i, s) => {})
                        .Select(pair => new BTSTypes.Operations.Property()
                        {
                            TemplateId = pair.Key,
                            Value = pair.Value.Item1,
                        }).ToArray();
        }

        /// <summary>
        /// This method is used to prepare the responses from the Custom Attribute control into template id + value
        /// combinations.
        /// </summary>
        /// <param name="responseCustomAttributes"></param>
        /// <param name="standardPropertyHandler">Action to perform when a standard (not an Attribute) value is found</param>
        /// <returns></returns>
        internal static Dictionary<Guid, Tuple<string, int>> PrepareCustomProperties(
            IEnumerable<PWRFIAttribute> responseCustomAttributes, Action<int, string> standardPropertyHandler)
        {
            Guid guidKey = Guid.Empty;
            int sequenceNumber = -1;
            var jsonListWithTemplateKeys = new Dictionary<string, string>();
            var responseNamedValue = new Dictionary<Guid, Tuple<string, int>>();

            foreach (var attr in responseCustomAttributes)
            {
                 // For the values that are returned, this is a lot of interpretation that is done, meaning
                 // here we EXPECT to have the entire property object, not just the Id and the list of values
                 // This handles the fact that some values are standard properties and note Custom Attributes
                 // Those standard properties are expected to be BEFORE the Custom Attributes via the BitConverter 
                 // conversion to int
                 // The Guid is actually constructed a couple of bytes at a time, 
                 // that's how we have fields like Sequence Number, LinkedSequenceNumber, etc, in the Guid
                 if (!attr.IsModified && !attr.Values.Any()) continue;

                var value = attr.Id.ToByteArray();
                var seqNum = BitConverter.ToInt32(value, 0) - 50;
                var dataType = BitConverter.ToInt16(value, 6);

                // TemplateId(Guid) [Group, Sequence Number, AttributeDataType, PropertyCondition(filled only for the calculated properties), LinkedTemplateSequenceNumber]
                if (0 > seqNum || !attr.HasTemplateId())
                {
                    if (0 > seqNum)
                        standardPropertyHandler(seqNum, attr.Values.FirstOrDefault());
                    continue;
                }

                // In this case, we are talking about a custom property and this is where the interpretation of
                // the data structure returned by the Custom Attribute control is interpretted
                AttributeDataType attributeDataType = (AttributeDataType) dataType;
                short linkedSequenceNumber = BitConverter.ToInt16(value, 4);
                // Linked Sequence Number > 0 is a dependent field with a multi-select that gathers
                // the multiple selected items into the value of the dependent field.
                // It is filled with the associated justification values for all
                // the selected standard values. (So don't need to send it to the server) 
                if (linkedSequenceNumber > 0)
                {
                    if (null != attr.Values && attr.Values.Length > 0 && jsonListWithTemplateKeys.ContainsKey(attr.JustificationFilter))
                        jsonListWithTemplateKeys[attr.JustificationFilter] = attr.Values.First();
                    continue;
                }

                // For dependent multi-list box fields we need to store the whole collection
                // to responseNamedValue dictionary each time the justification value is changed.
                if (attributeDataType == AttributeDataType.MultiListBox)
                {
                    // MultiList Attributes use TemplateId + AttributeParameter (sequence in this case)
                    // Except when they are also a dependent field, 
                    // then TemplateId + Justification Key (Guid) + AttributeParameter (sequece) is used.
                    guidKey = GetUniqueTemplateAttributeId(attr.GetTemplateId(), seqNum);
                    sequenceNumber = seqNum;

                    jsonListWithTemplateKeys = attr.Values.ToDictionary(a => a, a => "");
                    continue;
                }

                // All other properties store their list of values as JSON
                var propertyKey = GetUniqueTemplateAttributeId(attr.GetTemplateId(), seqNum);
                responseNamedValue[propertyKey] = new Tuple<string, int>(JsonConvert.SerializeObject(attr.Values), seqNum);
            }

            if (Guid.Empty != guidKey)
            {
                var jsonListForJustification = jsonListWithTemplateKeys.Select(x => JsonConvert.SerializeObject(new SerializableKeyValuePair<string, string>(x.Key, x.Value)));
                responseNamedValue[guidKey] = new Tuple<string, int>(JsonConvert.SerializeObject(jsonListForJustification), sequenceNumber);
            }

            return responseNamedValue;
        }

        /// <summary>
        /// Prepares the guid key for the particular key combination (3 key + guid combos in total).
        /// </summary>
        /// <param name="templateId"></param>
        /// <param name="sequenceNumber"></param>
        /// <returns></returns>
        private static Guid GetUniqueTemplateAttributeId(Guid templateId, int sequenceNumber)
        {
            return Guid.Empty != templateId ? templateId :
                new Guid(sequenceNumber, 0, 0, new byte[8]);
        }

        private OutgoingRFI RFIFrom(PWRFI pwRFI)
        {
            var rfi = new OutgoingRFI
                      {
                          ForwardedFromIncomingRfiId = pwRFI.ForwardedFrom == Guid.Empty ? null : pwRFI.ForwardedFrom,
                          Name = pwRFI.Subject,
                          Comment = pwRFI.Comment,
                          AcknowledgeDueReminderDaysCount = pwRFI.AcknowledgementDueDate.ReminderNumDays == -1 ? null : (int?)pwRFI.AcknowledgementDueDate.ReminderNumDays,
                          ResponseDueReminderDaysCount = pwRFI.ResponseDueDate.ReminderNumDays == -1 ? null : (int?)pwRFI.ResponseDueDate.ReminderNumDays
                      };
            if (!pwRFI.AcknowledgementDueDate.Date.HasValue)
            {
                rfi.AcknowledgeDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                rfi.AcknowledgeDueDaysAfterIssue = pwRFI.AcknowledgementDueDate.NumDays;
            }
            else
            {
                rfi.AcknowledgeDueActiveType = ActiveDueDateType.Date;
                rfi.AcknowledgeDueDate = pwRFI.AcknowledgementDueDate.Date;
            }
            if (!pwRFI.ResponseDueDate.Date.HasValue)
            {
                rfi.ResponseDueActiveType = ActiveDueDateType.DaysCountAfterIssue;
                rfi.ResponseDueDaysAfterIssue = pwRFI.ResponseDueDate.NumDays;
            }
            else
            {
                rfi.ResponseDueActiveType = ActiveDueDateType.Date;
                rfi.ResponseDueDate = pwRFI.ResponseDueDate.Date;
            }
            return rfi;
        }

        private readonly Repository m_wsgClient;
    }
}
