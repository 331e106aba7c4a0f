/*
 * Adds to `Operations` a set of service calls that mostly share one shape. Each builds a request
 * object and hands it to `m_client.Create` with two lambdas, one choosing what is sent and one
 * choosing what is read back, then returns the request's `Response`.
 * `CopyProjectCoverLetterTemplates` is a pipeline: it reads the templates of both projects, opens
 * upload transactions, copies the files in parallel, closes the uploads under names made unique by
 * `GetUniqueName`, and then creates the template records in one multipart request. Participant
 * creation sends every participant in one batch keyed by list position. It maps each answer back
 * to its input and either returns errors or throws them.
 */
namespace BTSTypes
{
    using BRIRIBEX.Model.Enum;
    using System;
    using System.Linq.Expressions;
    using System.Collections.Generic;
    using Newtonsoft.Json;
    using WSGSharp;
    using Role = BRIRIBEX.Model.Enum.ProjectParticipantRole;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Text.RegularExpressions;

    public partial class Operations: IOperations
    {
        /// <summary>
        /// Sends the whole request object and reads back only `CopyDate` and
        /// `ForwardedPackageChanges` of the response. `saveChanges` defaults to false.
        /// </summary>
        public Operations.CopyForwardedResponsesResponse CopyForwardedResponses(string projectRepositoryId, Guid incomingPackageId, ICollection<Guid> forwardedPackagesIds, bool saveChanges = false, string authenticationToken = null)
        {
            Operations.CopyForwardedResponsesRequest request = new Operations.CopyForwardedResponsesRequest(incomingPackageId, forwardedPackagesIds, saveChanges);
            return this.m_client.Create<Operations.CopyForwardedResponsesRequest>(request, x => new {
                x = x 
            }, x => new {
                CopyDate = x.Response.CopyDate,
                ForwardedPackageChanges = x.Response.ForwardedPackageChanges
            }, projectRepositoryId, authenticationToken, true).Response;
        }

        public void CopyProjectCoverLetterTemplates(Repository repository, string bcKey1, Guid sourceProjectId, string bcKey2, Guid targetProjectId, bool resetDefault, string authenticationToken = null)
        {
            string sourceId = sourceProjectId.ToString();
            // The projection loads each cover letter template together with its `File`. `File.Url`
            // is needed to download the content and `File.Name` to name the copy. The source is
            // read with `bcKey1` and the target with `bcKey2`.
            Project sourceProject = m_client.Get<Project>(sourceId, p => new { CoverLetterTemplates = from clt in p.CoverLetterTemplates

                                                                                                 select new { clt, clt.File } }, bcKey1, authenticationToken);
            string targetId = targetProjectId.ToString();
            // The target project is read only to collect its existing template file names.
            Project targetProject = m_client.Get<Project>(targetId, p => new { CoverLetterTemplates = from clt in p.CoverLetterTemplates

                                                                                                  select new { clt, clt.File } }, bcKey2, authenticationToken);

            // Opens one upload transaction per source template in the target context. The
            // transactions are paired with the templates by position, so template `i` uploads into
            // transaction `i`.
            var uploadStartResponse = repository.Operations.UploadStart(bcKey2, sourceProject.CoverLetterTemplates.Length, null, authenticationToken).ToArray();
            var sourceCoverLetterTemplateAndUploadData = sourceProject.CoverLetterTemplates.Select((x, i) => new { SourceCoverLetterTemplate = x, UploadTransaction = uploadStartResponse[i] }).ToList();
            // `Task.Run` unwraps the async delegate, so `WaitAll` blocks until every download and
            // blob upload has finished. If any copy fails, the failure surfaces as an
            // `AggregateException` before any upload is closed.
            Task.WaitAll((from x in sourceCoverLetterTemplateAndUploadData

                          select Task.Run(() => CopyCoverLetterTemplateFileAsync(x.SourceCoverLetterTemplate, x.UploadTransaction))).ToArray());
            // When `resetDefault` is true, the set is emptied. Names are then kept unique only
            // within the copied batch, not against the target's current templates.
            HashSet<string> existingNames = new HashSet<string>(from x in targetProject.CoverLetterTemplates select x.File.Name);
            if (resetDefault) existingNames.Clear();
            // `ToList` runs `GetUniqueName` once per template in source order. Each chosen name is
            // added to the shared set, so later templates in the batch cannot reuse it.
            var rslt = repository.Operations.UploadEndOperation.Execute(bcKey2, (from x in sourceCoverLetterTemplateAndUploadData
                        select new UploadEndOperationClass.UploadEndIn()
                        {
                            UploadTransactionId = x.UploadTransaction.UploadTransactionId,
                            FileName = GetUniqueName(x.SourceCoverLetterTemplate.File.Name, existingNames)
                        }).ToList(), authenticationToken);

            // The join matches on transaction id rather than on position, because the rows
            // returned by the upload end need not follow input order. A template whose transaction
            // has no matching result row is dropped by the inner join.
            var joinedData =
              (from x in sourceCoverLetterTemplateAndUploadData
               join y in rslt on x.UploadTransaction.UploadTransactionId equals y.UploadTransactionId
               select new { x.SourceCoverLetterTemplate, CopyedFile = y.File }).ToList();

            // Each new template record points at the newly uploaded file's id and copies
            // `Description` and `IsDefault` from its source template.
            List<WSGSharp.ICreateRequestMessage<ProjectCoverLetterTemplate>> requests = joinedData.Select(x =>
                repository.ProjectCoverLetterTemplates

                  .CreateRequest(bcKey2, targetProjectId, x.CopyedFile.Id, x.SourceCoverLetterTemplate.Description,
                                  x.SourceCoverLetterTemplate.IsDefault)).ToList<WSGSharp.ICreateRequestMessage<ProjectCoverLetterTemplate>>();

            // All creates go out together in one multipart request.
            repository.ExecuteMultipartRequest(requests, authenticationToken);
        }

        /// <summary>
        /// Reads group 2 of `s_nameChecker`'s match as the starting counter, or uses 0 when it is
        /// blank. A non-blank value must parse as an `int`. If the name is taken, the method
        /// rebuilds a candidate from the original `name`, replacing the first match with "(n)"
        /// followed by group 3, and increments n until the candidate is free. For example, with
        /// group 2 blank, the first candidate uses "(1)". The chosen name is always added to
        /// `existingNames`, including when no renaming was needed.
        /// </summary>
        private string GetUniqueName(string name, HashSet<string> existingNames)
        {
            Group group = s_nameChecker.Match(name).Groups[2];

            int nb = !string.IsNullOrWhiteSpace(group.Value) ? Int32.Parse(group.Value) : 0;
            string newName = name;
            if (existingNames.Contains(newName))
            {
                do
                {
                    newName = s_nameChecker.Replace(name, String.Format("({0})$3", ++nb), 1);
                } while (existingNames.Contains(newName));
            }
            existingNames.Add(newName);
            return newName;
        }

        /// <summary>
        /// Copies each category's action into the request. Every category defaults to `None`.
        /// `numbering` and `projectWiseStorage` use the `CopyAction` enum rather than
        /// `CopyActionMergeable`.
        /// </summary>
        public Operations.CopyProjectSetttingsResponse CopyProjectSettings(string repositoryId, string sourceProjectUri, BRIRIBEX.Model.Enum.CopyActionMergeable answerReviewRequiredField = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable attributeTemplateSets = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable classifications = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable coverLetterTemplates = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable notifications = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyAction numbering = CopyAction.None, BRIRIBEX.Model.Enum.CopyAction projectWiseStorage = CopyAction.None, BRIRIBEX.Model.Enum.CopyActionMergeable purposeTemplates = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable schedulingSettings = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable packageSubtypes = CopyActionMergeable.None, BRIRIBEX.Model.Enum.CopyActionMergeable enhancedVisibility = CopyActionMergeable.None, string authenticationToken = null)
        {
            Operations.CopyProjectSettingsRequest settingsRequest = new Operations.CopyProjectSettingsRequest();
            settingsRequest.SourceProjectUri = sourceProjectUri;
            settingsRequest.AnswerReviewRequiredField = answerReviewRequiredField;
            settingsRequest.AttributeTemplateSets = attributeTemplateSets;
            settingsRequest.Classifications = classifications;
            settingsRequest.CoverLetterTemplates = coverLetterTemplates;
            settingsRequest.Notifications = notifications;
            settingsRequest.Numbering = numbering;
            settingsRequest.ProjectWiseStorage = projectWiseStorage;
            settingsRequest.PurposeTemplates = purposeTemplates;
            settingsRequest.SchedulingSettings = schedulingSettings;
            settingsRequest.PackageSubtypes = packageSubtypes;
            settingsRequest.EnhancedVisibility = enhancedVisibility;
            Operations.CopyProjectSettingsRequest request = settingsRequest;
            return this.m_client.Create<Operations.CopyProjectSettingsRequest>(request, x => x, x => x.Response, repositoryId, authenticationToken, true).Response;
        }
        /// <summary>
        /// A fixed preset: it always leaves `AnswerReviewRequiredField` at `None`, merges the
        /// mergeable categories, and overwrites `Numbering` and `ProjectWiseStorage`. Here
        /// `authenticationToken` has no default.
        /// </summary>
        public Operations.CopyProjectSetttingsResponse MergeProjectSettings(string repositoryId, string sourceProjectUri, string authenticationToken)
        {
            Operations.CopyProjectSettingsRequest settingsRequest = new Operations.CopyProjectSettingsRequest();
            settingsRequest.SourceProjectUri = sourceProjectUri;
            settingsRequest.AnswerReviewRequiredField = CopyActionMergeable.None;
            settingsRequest.AttributeTemplateSets = CopyActionMergeable.Merge;
            settingsRequest.Classifications = CopyActionMergeable.Merge;
            settingsRequest.CoverLetterTemplates = CopyActionMergeable.Merge;
            settingsRequest.Notifications = CopyActionMergeable.Merge;
            settingsRequest.Numbering = CopyAction.Overwrite;
            settingsRequest.ProjectWiseStorage = CopyAction.Overwrite;
            settingsRequest.PurposeTemplates = CopyActionMergeable.Merge;
            settingsRequest.SchedulingSettings = CopyActionMergeable.Merge;
            settingsRequest.PackageSubtypes = CopyActionMergeable.Merge;
            settingsRequest.EnhancedVisibility = CopyActionMergeable.Merge;
            Operations.CopyProjectSettingsRequest request = settingsRequest;
            return this.m_client.Create<Operations.CopyProjectSettingsRequest>(request, x => x, x => x.Response, repositoryId, authenticationToken, true).Response;
        }

        /// <summary>
        /// The same preset shape as `MergeProjectSettings`, except that every mergeable category
        /// except `AnswerReviewRequiredField` is overwritten.
        /// </summary>
        public Operations.CopyProjectSetttingsResponse OverwriteProjectSettings(string repositoryId, string sourceProjectUri, string authenticationToken)
        {
            Operations.CopyProjectSettingsRequest settingsRequest = new Operations.CopyProjectSettingsRequest();
            settingsRequest.SourceProjectUri = sourceProjectUri;
            settingsRequest.AnswerReviewRequiredField = CopyActionMergeable.None;
            settingsRequest.AttributeTemplateSets = CopyActionMergeable.Overwrite;
            settingsRequest.Classifications = CopyActionMergeable.Overwrite;
            settingsRequest.CoverLetterTemplates = CopyActionMergeable.Overwrite;
            settingsRequest.Notifications = CopyActionMergeable.Overwrite;
            settingsRequest.Numbering = CopyAction.Overwrite;
            settingsRequest.ProjectWiseStorage = CopyAction.Overwrite;
            settingsRequest.PurposeTemplates = CopyActionMergeable.Overwrite;
            settingsRequest.SchedulingSettings = CopyActionMergeable.Overwrite;
            settingsRequest.PackageSubtypes = CopyActionMergeable.Overwrite;
            settingsRequest.EnhancedVisibility = CopyActionMergeable.Overwrite;
            Operations.CopyProjectSettingsRequest request = settingsRequest;
            return this.m_client.Create<Operations.CopyProjectSettingsRequest>(request, x => x, x => x.Response, repositoryId, authenticationToken, true).Response;
        }

        public ProjectParticipant CreateProjectParticipant(string repositoryId, bool canIssue, bool canReview, bool canReviewAnswer, bool canReceive, Role role, string roleTitle, string accountEmail, string authenticationToken = null)
        {
            List<ProjectParticipantToCreate> ptc = new List<ProjectParticipantToCreate> {  new ProjectParticipantToCreate ()
                {
                    CanIssue = canIssue,
                    CanReceive = canReceive,
                    CanReview = canReview,
                    CanReviewAnswer = canReviewAnswer,
                    Email = accountEmail,
                    Role = role,
                    RoleTitle = roleTitle
                }};
            // Sends one participant with notifications on. `Single` relies on the core returning
            // exactly one tuple for the one input, and an error is thrown instead of being
            // returned.
            Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut> tuple = this.CreateProjectParticipantsCore(repositoryId, ptc, true, authenticationToken).Single();
            CreateProjectParticipantsOut fmpp = tuple.Item2;
            if (fmpp.Error != null) {
                throw fmpp.Error;
            }
            return fmpp.ProjectParticipant;
        }

        /// <summary>
        /// The core call runs eagerly, so the whole batch is created before this returns. The throw
        /// expression runs only during enumeration, at the first failed item, after earlier
        /// successes have already been yielded.
        /// </summary>
        public IEnumerable<Tuple<ProjectParticipantToCreate, ProjectParticipant>> CreateProjectParticipants(string repositoryId, IEnumerable<ProjectParticipantToCreate> projectParticiapants, bool sendNotifications, string authenticationToken = null)
        {
            return 
                from y in CreateProjectParticipantsCore(repositoryId, projectParticiapants, sendNotifications, authenticationToken)
                select new Tuple<ProjectParticipantToCreate, ProjectParticipant>(y.Item1, y.Item2.Error == null ? y.Item2.ProjectParticipant : throw y.Item2.Error);
        }

        public IEnumerable<Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut>> CreateProjectParticipantsCore(string repositoryId, IEnumerable<ProjectParticipantToCreate> projectParticiapants, bool sendNotifications, string authenticationToken = null)
        {
            // Materialized so that positions stay stable: each DTO's `Id` is its index, and that
            // index is how the answers are matched back.
            List<ProjectParticipantToCreate> lpc = projectParticiapants.ToList();
           
            List<Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut>> l =
                new List<Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut>>();
            CreateProjectParticipantsRequest participantsRequest = new CreateProjectParticipantsRequest();
            participantsRequest.SendNotifications = sendNotifications;
            participantsRequest.Requests = lpc.Select((x, i) => new CreateProjectParticipantsRequest.DTO() {
                                       Id = i,
                                       CanIssue = x.CanIssue,
                                       CanReceive = x.CanReceive,
                                       CanReview = x.CanReview,
                                       CanReviewAnswer = x.CanReviewAnswer,
                                       Email = x.Email,
                                       Role = x.Role,
                                       RoleTitle = x.RoleTitle
                                   }).ToList<CreateProjectParticipantsRequest.DTO>();
            CreateProjectParticipantsRequest request = participantsRequest;
            // The whole batch goes out as a single create request.
            CreateProjectParticipantsResponse response = this.m_client.Create<CreateProjectParticipantsRequest>(request, rqst => rqst, rqst => rqst.Response, repositoryId, authenticationToken, true).Response;
            for (int i = 0; i < lpc.Count; i++)
            {
                ProjectParticipantToCreate ppstc = lpc[i];
                // `Single` throws if the response holds no answer, or more than one answer, for
                // index `i`.
                CreateProjectParticipantsResponse.DTO participantResponse = response.Responses.Single(x => x.Request.Id == i);
                // A blank `Error` string counts as success. The returned participant is built from
                // the server's copy of the fields, not from the input.
                if (string.IsNullOrWhiteSpace(participantResponse.Error))
                {
                    l.Add(new 
                        Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut>(ppstc, 
                        new 
                            CreateProjectParticipantsOut() {
                                ProjectParticipant = new ProjectParticipant() {

                                    Id = participantResponse.ProjectParticipant.Id,
                                    CanIssue = participantResponse.ProjectParticipant.CanIssue,
                                    CanReceive = participantResponse.ProjectParticipant.CanReceive,
                                    CanReview = participantResponse.ProjectParticipant.CanReview,
                                    CanReviewAnswer = participantResponse.ProjectParticipant.CanReviewAnswer,
                                    Role = participantResponse.ProjectParticipant.Role,
                                    RoleTitle = participantResponse.ProjectParticipant.RoleTitle
                                }
                    }
                        )
                    );
                }
                else
                {
                    Error fmple;
                    // The error text is first read as a JSON `WSGServerError`. Any failure to
                    // deserialize it falls back to wrapping the raw string, so every failed item
                    // still gets an `Error`.
                    try
                    {
                        fmple = new Error(JsonConvert.DeserializeObject<WSGServerError>(participantResponse.Error));
                    }
                    catch (Exception)
                    {
                        fmple = new Error(participantResponse.Error);
                    }
                    l.Add(new Tuple<ProjectParticipantToCreate, CreateProjectParticipantsOut>(ppstc, new CreateProjectParticipantsOut()
                    {
                        Error = fmple
                    }));
                }
            }
            return l;
        }
        public Operations.IDelegateIncomingPackageRecipientOperationClass DelegateIncomingPackageRecipientOperation
        {
            get
            {
                // Created on first access and cached in the field, then reused on later calls.
                return this.m_delegateIncomingPackageRecipientOperationClass ?? (this.m_delegateIncomingPackageRecipientOperationClass = new Operations.DelegateIncomingPackageRecipientOperationClass(this.m_client));
            }
        }

        public void DeleteDxm(string repositoryId, Guid id, string authenticationToken = null)
        {
            Operations.DeleteProjectDxmOperation operation = new Operations.DeleteProjectDxmOperation();
            // Only the project's `Id` is filled in. It is both what is sent and what is read back.
            operation.Project = new Project()
            {
                Id = id
            };
            this.m_client.Create<Operations.DeleteProjectDxmOperation>(operation, x => x.Project.Id, x => x.Project.Id, repositoryId, authenticationToken, true);
        }

        public void DisableProject(string repositoryId, Guid id, string authenticationToken = null)
        {
            Operations.DisableProjectOperation operation = new Operations.DisableProjectOperation();
            operation.Project = new Project()
            {
                Id = id
            };
            // Same pattern as `DeleteDxm`, but with the disable operation type.
            this.m_client.Create<Operations.DisableProjectOperation>(operation, x => x.Project.Id, x => x.Project.Id, repositoryId, authenticationToken, true);
        }

        public Operations.DummyPingResponse DummyPing(string repositoryId, Guid id, bool cancel, string authenticationToken = null)
        {
            Operations.DummyPingRequest pingRequest = new Operations.DummyPingRequest();
            pingRequest.Key = id;
            pingRequest.CancelActivePing = cancel;
            Operations.DummyPingRequest request = pingRequest;
            // Sends `Key` and `CancelActivePing`, and reads back the response together with its
            // `Roles`.
            return this.m_client.Create<Operations.DummyPingRequest>(request, x => new {
                Key = x.Key,
                CancelActivePing = x.CancelActivePing
            }, x => new {
                Response = x.Response,
                Roles = x.Response.Roles
            }, repositoryId, authenticationToken, true).Response;
        }

        public Operations.DummyTestResponse DummyTest(string repositoryId, Guid id, bool cancel, string authenticationToken = null)
        {
            Operations.DummyTestRequest testRequest = new Operations.DummyTestRequest();
            testRequest.Key = id;
            testRequest.CancelActivePing = cancel;
            Operations.DummyTestRequest request = testRequest;
            // Same request and projection shape as `DummyPing`, but with the test request types.
            return this.m_client.Create<Operations.DummyTestRequest>(request, x => new {
                Key = x.Key,
                CancelActivePing = x.CancelActivePing
            }, x => new {
                Response = x.Response,
                Roles = x.Response.Roles
            }, repositoryId, authenticationToken, true).Response;
        }

        public Operations.EnableInstantInviteNotificationsResponse EnableInstantInviteNotifications(string email, bool enable, string authenticationToken = null)
        {
            Operations.EnableInstantInviteNotificationsRequest notificationsRequest = new Operations.EnableInstantInviteNotificationsRequest();
            notificationsRequest.Enable = enable;
            notificationsRequest.Email = email;
            Operations.EnableInstantInviteNotificationsRequest request = notificationsRequest;
            // A null repository id is passed, so this request is not bound to a repository. The
            // returned object replaces the local request before its `Response` is read.
            request = this.m_client.Create<Operations.EnableInstantInviteNotificationsRequest>(request, x => new {
                Email = x.Email,
                Enable = x.Enable
            }, x => new {
                Response = x.Response
            }, null, authenticationToken, true);
            return request.Response;
        }

        public void EnableProject(string repositoryId, string authenticationToken = null)
        {
            Operations.EnableProjectOperation operation = new Operations.EnableProjectOperation();
            Operations.EnableProjectOperation request = operation;
            // The operation carries no fields. `repositoryId` alone says which project is enabled,
            // and the whole object is projected both ways.
            this.m_client.Create<Operations.EnableProjectOperation>(request, x => x, x => x, repositoryId, authenticationToken, true);
        }
    }
}
