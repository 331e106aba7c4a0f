/*
 * Reads and changes project-level records through the clients m_wsgClient and
 * m_wsgClientMinimalTree. Project reads pair a request builder, which returns an unexecuted
 * get-all request, with a getter that executes it, blocks on the response and takes the single
 * match or null. Participant and notification-setting calls first turn the integer project id into
 * a repository id with GetExistingBcProjectId. The two AddMissingAttributes overloads work as a
 * pair: the first decides whether anything may be written and the second syncs the missing
 * ProjectWise URI and id attributes. RemoveProjectPwAttributes deletes the URI and storage
 * attributes in one batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Common;
using BRIRIBEX.Model;
using BTSTypes;
using BTSTypes.Objects;
using BTSTypes.PWAttributeTypes;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Eb.Client;
using ProjectWise;
using Microsoft.Azure.Storage.Blob;
using Project = BTSTypes.Project;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Microsoft.Extensions.Logging;
using BRIRIBEX.Model.Enum;
using IOperations = BTSTypes.IOperations;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Builds the request with GetTransmittalProjectForDraftsRequest, sends it through
        /// m_wsgClient as a one-item multipart batch, then blocks on the response. SingleOrDefault
        /// yields null when no project matches the key and throws if more than one does.
        /// </summary>
        protected virtual Project GetTransmittalProjectForDrafts(ILogContext logScope, string bentleyConnectKey)
        {
            LogContextHelper.CreateProjectScope(logScope, nameof(GetTransmittalProjectForDrafts), bentleyConnectKey);

            var request = GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey);

            m_wsgClient.ExecuteMultipartRequest(new[] { request });

            return request.GetResponseAsync().Result.SingleOrDefault();
        }

        /// <summary>
        /// Returns an unexecuted request for the project whose Uri equals bentleyConnectKey. It
        /// selects the project's attributes, its scheduling settings and every participant with
        /// user info, but only the account email of the project manager. The caller must execute
        /// the request before reading the response, as GetMinimalTransmittalProject does.
        /// </summary>
        protected WSGSharp.IGetAllRequestMessage<Project> GetMinimalTransmittalProjectRequest(ILogContext logScope, string bentleyConnectKey)
        {
            logScope.Log("(GetMinimalTransmittalProject)Client.Projects.GetAllRequest ({0})", bentleyConnectKey);

            return m_wsgClient.Projects.GetAllRequest(bentleyConnectKey, x => new
            {
                x,
                x.Attributes,
                x.SchedulingSettings,
                Participants = x.ProjectParticipants.Select(pp => new { pp, pp.UserInfo }),
                ProjectManager = new
                {
                    Account = new
                    {
                        Email = x.ProjectManager.UserInfo.Email
                    }
                }
            }, x => x.Uri == bentleyConnectKey);
        }

        protected virtual Project GetMinimalTransmittalProject(ILogContext logScope, string bentleyConnectKey)
        {
            var request = GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);

            // Unlike GetTransmittalProjectForDrafts, execution is routed through a named
            // multiple-request scope of logScope rather than calling ExecuteMultipartRequest
            // directly.
            logScope.StartMultipleRequestScope("GetMinimalTransmittalProject", new WSGSharp.ICrudRequestMessage[] { request }).Execute(m_wsgClient);

            return request.GetResponseAsync().Result.SingleOrDefault();
        }

        /// <summary>
        /// Creates the participant with the RESTRICTED role and the default user role text from
        /// resources. canIssue is the only flag callers control; the three flags after it are fixed
        /// to false.
        /// </summary>
        public ProjectParticipant AddProjectParticipant(int projectId, string email, bool canIssue = false)
        {
            using (m_logger.BeginScope(nameof(AddProjectParticipant)))
            {
                m_logger.LogTrace("({projectId}, {canIssue})", projectId, canIssue);

                string repositoryId = GetExistingBcProjectId(projectId, out _);

                m_logger.LogTrace("Operations.CreateProjectParticipant({repositoryId}, {canIssue})", repositoryId, canIssue);

                var participant = m_wsgClient.Operations.CreateProjectParticipant(
                    repositoryId,
                    canIssue,
                    false,
                    false,
                    false,
                    BRIRIBEX.Model.Enum.ProjectParticipantRole.RESTRICTED,
                    Properties.Resources.Default_UserRole,
                    email);

                // Now we get the participant that was created, with its project name
                return m_wsgClientMinimalTree.ProjectParticipants.Get(repositoryId, x => new { x, x.Project.Name }, x => x.Id == participant.Id);
            }
        }

        /// <summary>
        /// Looks up the setting whose type equals the enum's integer value and translates it,
        /// returning null when the repository has none of that type. Casting the enum to int once
        /// keeps both sides of the filter comparison integers.
        /// </summary>
        public TransmittalTypes.NotificationSetting GetProjectNotificationSetting(ILogContext logScope, int projectId, TransmittalTypes.NotificationType type)
        {
            string repositoryId = GetExistingBcProjectId(projectId, out _);

            var notificationType = (int)type;

            logScope.Log("Client.NotificationSettings.Get ({0}, {1})", projectId, repositoryId);
            var wsgNotificationSetting = m_wsgClient.NotificationSettings.Get(repositoryId, x => (int)x.Type == notificationType);

            if (wsgNotificationSetting == null)
            {
                return null;
            }

            return ProjectInfoTranslator.GetNotificationSetting(wsgNotificationSetting);
        }

        /// <summary>
        /// Guard layer: returns in test mode, or when a different ProjectWise project is already
        /// linked (linkedProjectId set and unequal to pwProjectId). It also returns when both the
        /// URI and the id are present, so the overload below is reached only if at least one of
        /// them is missing. Example: an empty pwUri with linkedProjectId equal to pwProjectId
        /// passes both checks and syncs only the URI.
        /// </summary>
        private void AddMissingAttributes(ILogContext logScope, string pwUri, Guid projectId, Guid linkedProjectId, Guid pwProjectId)
        {
            // Avoid to use a different PW Project if in DC / GP there's already a link
            if (IsTestMode() || (Guid.Empty != linkedProjectId && pwProjectId != linkedProjectId))
            {
                return;
            }

            // The datasource is fetched before the second check, so it is read even when nothing
            // ends up being added.
            var ds = GetActiveProjectWiseDatasource();

            if (!string.IsNullOrEmpty(pwUri) && Guid.Empty != linkedProjectId)
            {
                return;
            }

            AddMissingAttributes(logScope.CreateScope("AddMissingAttributes ({0}, {1}, {2})", projectId, linkedProjectId, pwProjectId), ds, pwUri, projectId, linkedProjectId, pwProjectId);
        }

        /// <summary>
        /// Collects one PWAttribute per missing value and syncs them in a single call. When called
        /// from the guard overload, the list always holds one or two entries.
        /// </summary>
        private void AddMissingAttributes(ILogContext logScope, Datasource ds, string pwUri, Guid projectId, Guid linkedProjectId, Guid pwProjectId)
        {
            ICollection<PWAttribute> attributesToSync = new List<PWAttribute>();

            if (string.IsNullOrEmpty(pwUri))
            {
                // The new URI is the string form of a Moniker built from the active datasource and
                // pwProjectId.
                var pwUriNew = new Moniker(ds, new ProjectId(pwProjectId)).ToString();

                logScope.Log("Updating PWProjectUri to {0}", pwUriNew);

                attributesToSync.Add(new PWAttribute
                {
                    Name = PWAttributeNames.PWProjectUri,
                    Value = pwUriNew
                });
            }

            if (Guid.Empty == linkedProjectId)
            {
                logScope.Log("Updating PWProjectId to {0}", pwProjectId);

                attributesToSync.Add(new PWAttribute
                {
                    Name = PWAttributeNames.PWProjectId,
                    Value = pwProjectId.ToString()
                });
            }

            // Sync project attributes.
            m_wsgClientMinimalTree.Operations.SyncPWProjectAttributes(attributesToSync, projectId);
        }

        /// <summary>
        /// Removes the PW project URI and storage attributes of the project
        /// </summary>
        public void RemoveProjectPwAttributes(ILogContext logScope, int projectId, string repositoryId)
        {
            // Replaces logScope with a project scope, so every later log call in this method uses
            // the returned scope.
            logScope = LogContextHelper.CreatePWProjectScope(logScope, nameof(RemoveProjectPwAttributes), projectId);

            // Converts the integer local id into a ProjectWise project whose PersistentId is
            // compared with the stored attribute below.
            var pwProjectId = GetActiveProjectWiseDatasource().Projects.MakeFromLocalId(projectId);

            logScope.Log("Client.Projects.Get ({0})", repositoryId);
            var project = m_wsgClient.Projects.Get(repositoryId, p => p.Attributes, x => x.Uri == repositoryId);

            // Here a missing repository project is an error, whereas the getters above return
            // null.
            if (project == null)
            {
                throw new Exception(Properties.Resources.ErrorProjectNotFound);
            }

            if (project.Attributes.Length > 0)
            {
                // Deletes only when the stored PW_PROJ_ID is empty or names this same ProjectWise
                // project; if another project is linked, its attributes stay in place. PW_PROJ_ID
                // itself is not deleted, only PW_PROJ_URI and PW_PROJ_STORAGE.
                var attributePWProjectId = PWPackageBase.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");

                if (attributePWProjectId == Guid.Empty || attributePWProjectId == pwProjectId.PersistentId)
                {
                    var deleteRequests = logScope.StartMultipleRequestScope("Delete Attributes");

                    foreach (var attribute in project.Attributes)
                    {
                        if (attribute.Name == "PW_PROJ_URI" ||
                            attribute.Name == "PW_PROJ_STORAGE")
                        {
                            deleteRequests.Add(m_wsgClient.ProjectAttributes.DeleteRequest(repositoryId, attribute.Id));
                        }
                    }

                    // The batch executes only when at least one matching attribute was queued, so
                    // an empty batch is never sent.
                    if (deleteRequests.Any())
                    {
                        deleteRequests.Execute(m_wsgClient);
                    }
                }
            }
        }
    }
}
