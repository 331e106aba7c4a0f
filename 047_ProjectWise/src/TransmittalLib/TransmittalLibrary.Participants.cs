/*
 * Finds the people who can receive, review or advise on project transmittals through WsgClient
 * operations, and turns each result into a PWTrExternalPerson. The two participant methods share
 * one private query, which finds the project's repository from the active ProjectWise datasource
 * and then locates the matching project in that repository. The add and remove methods first
 * change reviewers or advisors, then read the incoming responses again. Callers therefore get the
 * updated state, converted against CurrentUser.
 */
#region DLL Import
#region Microsoft .NET Framework
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using WSGSharp;
using BTSTypes;
#endregion

#region Libraries
using TransmittalTypes;
using ProjectWise;
using ProjectWise.Deliverables.Management.Client.Managed;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using System.Security.Cryptography;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Queue;
using Newtonsoft.Json;
using System.Net.Mail;
using BRIRIBEX.Model.Enum;
#endregion
#endregion

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// The Select mapping runs lazily, so the caller decides when the people are built; both
        /// public wrappers turn the result into an array or a lookup straight away.
        /// </summary>
        private IEnumerable<PWTrExternalPerson> GetExternalProjectParticipantsInternal(int projectId, bool includeMyself, string pattern)
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            var pwProjectId = ds.Projects.MakeFromLocalId(projectId);
            var repositoryId = GetExistingBCProjectId(ds, pwProjectId);
            // The repository id is looked up twice: once as the repository to query and once as
            // the BentleyConnectKey the project must match. Single() throws if no project matches
            // or if more than one does.
            var ret = WsgClient.Operations.GetPossibleRecipients(repositoryId, WsgClient.Projects.GetAll<Guid>(repositoryId, x => x.Id, x => x.BentleyConnectKey == GetExistingBCProjectId(ds, pwProjectId)).Single().Id, includeMyself, pattern).Select(x => new PWTrExternalPerson()
            {
                Email = x.PersonEmail,
                FirstName = x.PersonName,
                LastName = x.PersonSurname,
                HasPortalAccess = true,
                PortalLoginName = x.PersonEmail,
                Membership = new PWTrOrgMember[]
                    {
                        new PWTrOrgMember()
                        {
                            // A recipient with no ProjectLinkId is treated as pending: the job
                            // title is empty, and the company and project names come from
                            // placeholder resource strings instead of the link data.
                            JobTitle = !x.ProjectLinkId.HasValue? "": x.PersonRoleTitle,
                            OrgName = !x.ProjectLinkId.HasValue? ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.Pending_User_Company : x.ProjectLinkCompanyName
                        }
                    },
                Role = x.PersonRole,
                ProjectLinkId = x.ProjectLinkId,
                LinkInviteId = x.LinkInviteId,
                ProjectLinkName = !x.ProjectLinkId.HasValue? ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.Pending_User_Project : x.ProjectLinkName,
                IsInternal = x.IsInternal
            });
            return ret;
        }
        
        public PWTrExternalPerson[] GetExternalProjectParticipants(int projectId, string pattern, bool includeMyself)
        {
            // Passes the arguments on in a different order: pattern and includeMyself swap places
            // in the private signature.
            return GetExternalProjectParticipantsInternal(projectId, includeMyself, pattern).ToArray();
        }
        
        public ILookup<string, PWTrExternalPerson> GetExternalProjectParticipantsLookup(int projectId, bool includeMyself, string pattern)
        {
            // Keys are lowercased emails, so addresses that differ only in case end up under one
            // key, and a key can hold several people. A null Email would throw here.
            return GetExternalProjectParticipantsInternal(projectId, includeMyself, pattern).ToLookup(x => x.Email.ToLower(), x => x);
        }
        
        /// <summary>
        /// Only candidates with CanActAsAdditionReviewer set are kept. The participant id goes into
        /// ProjectLinkId, the organisation name is left empty and every result is marked internal.
        /// </summary>
        public PWTrExternalPerson[] GetPosibleAdditionalReviewers(string repositoryId, IEnumerable<Guid> responseIds)
        {
            var posibleReviewers = WsgClient.Operations.GetPosibleAdditionalReviewers(repositoryId, responseIds);
            
            return posibleReviewers.Where(x => x.CanActAsAdditionReviewer).Select(x => new PWTrExternalPerson()
            {
                Email = x.PersonEmail,
                FirstName = x.PersonName,
                LastName = x.PersonSurname,
                HasPortalAccess = true,
                PortalLoginName = x.PersonEmail,
                Membership = new PWTrOrgMember[]
                    {
                        new PWTrOrgMember()
                        {
                            JobTitle = x.PersonRoleTitle,
                            OrgName = ""
                        }
                    },
                ProjectLinkId = x.ProjectParticipantId,
                IsInternal = true
            }).ToArray();
        }

        /// <summary>
        /// Same mapping as for additional reviewers, but candidates are filtered on CanActAsAdvisor
        /// and come from the advisors of one response.
        /// </summary>
        public PWTrExternalPerson[] GetPossibleAdvisoryRecipients(string repositoryId, Guid response)
        {
            var posibleReviewers = WsgClient.Operations.GetPosibleAnswerAdvisors(repositoryId, response);

            return posibleReviewers.Where(x => x.CanActAsAdvisor).Select(x => new PWTrExternalPerson()
            {
                Email = x.PersonEmail,
                FirstName = x.PersonName,
                LastName = x.PersonSurname,
                HasPortalAccess = true,
                PortalLoginName = x.PersonEmail,
                Membership = new PWTrOrgMember[]
                    {
                        new PWTrOrgMember()
                        {
                            JobTitle = x.PersonRoleTitle,
                            OrgName = ""
                        }
                    },
                ProjectLinkId = x.ProjectParticipantId,
                IsInternal = true,
            }).ToArray();
        }
        
        /// <summary>
        /// Reviewers are added first, and only then is the recipients request sent, so the
        /// responses it returns already include the new reviewers. request.Response can only be
        /// read after ExecuteMultipartRequest has run.
        /// </summary>
        public IEnumerable<PWDocResponse> AddAdditionalReviewers(PackageId transmittalUri, IEnumerable<Guid> responseIds, DateTime dueDate, int dueReminderDays, string message, IEnumerable<Guid> reviewerIds)
        {
            WsgClient.Operations.AddAdditionalReviewers(transmittalUri.BentleyConnectKey, responseIds, dueDate, dueReminderDays, message, reviewerIds);
            var request = GetIncomingPackageRecipientsRequest(WsgClient, transmittalUri);
            WsgClient.ExecuteMultipartRequest(new[] { request });
            return PWTransmittal.ConvertIncomingResponses(request.Response, CurrentUser);
        }

        /// <summary>
        /// A single Get projects each advisory answer together with its files, its advisor
        /// recipient, that recipient's participant and account, and the answer id.
        /// ConvertAdvisoryAnswers then maps this into the result.
        /// </summary>
        private IEnumerable<PWRFIAdvisoryResponse> GetIncomingRFIAdvisoryResponses(string repositoryID, Guid responseID)
        {
            var result = WsgClient.IncomingRfiQuestionRecipientAnswers.Get(
                repositoryID, responseID,
                x => new
                {
                    AdvisoryAnswers = x.AdvisoryAnswers.Select(y => new { y, Files = y.Files.Select(qaf => new { qaf.Id, qaf.File }), y.AdvisorRecipient, y.AdvisorRecipient.ProjectParticipant, y.AdvisorRecipient.ProjectParticipant.Account, y.Answer.Id }).ToArray()
                });
            return result.AdvisoryAnswers.ConvertAdvisoryAnswers();
        }

        /// <summary>
        /// answerId is sent as the response id when the advisory responses are read back after the
        /// advisors are added.
        /// </summary>
        public IEnumerable<PWRFIAdvisoryResponse> AddAdvisoryRecipients(PackageId transmittalUri, Guid answerId, DateTime dueDate, int dueReminderDays, string message, IEnumerable<Guid> reviewerIds)
        {
            WsgClient.Operations.AddAnswerAdvisors(transmittalUri.BentleyConnectKey, answerId, dueDate, dueReminderDays, message, reviewerIds);
            return GetIncomingRFIAdvisoryResponses(transmittalUri.BentleyConnectKey, answerId);
        }

        public IEnumerable<PWDocResponse> RemoveAdditionalReviewers(PackageId transmittalUri, IEnumerable<Guid> reviewerIds)
        {
            // Each reviewer id becomes one delete request. With no ids, only the refresh request
            // is sent.
            List<ICrudRequestMessage> requests = reviewerIds.Select(reviewerId => WsgClient.IncomingPackageItemResponseAdditionalReviews.DeleteRequest(transmittalUri.BentleyConnectKey, reviewerId)).Cast<ICrudRequestMessage>().ToList();
            var incomingResponsesRequest = GetIncomingPackageRecipientsRequest(WsgClient, transmittalUri);
            // The refresh request is appended after all the deletes in the same multipart call,
            // and its Response is read once that call has run.
            requests.Add(incomingResponsesRequest);
            WsgClient.ExecuteMultipartRequest(requests);
            return PWTransmittal.ConvertIncomingResponses(incomingResponsesRequest.Response, CurrentUser);
        }
    }
}
