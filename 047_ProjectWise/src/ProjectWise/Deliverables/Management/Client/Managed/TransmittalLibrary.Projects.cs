/*
 * Reads transmittal projects and notification settings through the WSG client, and adds or removes
 * the PW_PROJ_URI, PW_PROJ_ID and PW_PROJ_STORAGE attributes that link a project to a ProjectWise
 * project. Requests are built first and send nothing until executed, either directly on
 * m_wsgClient or through a multiple-request scope from the log context; only then is each
 * request's Response read. Attribute writes and deletes are collected into one scope and executed
 * together.
 */
using System;
using System.Data;
using System.Linq;
using Eb.CloudObject.Interop;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using Bentley.ProjectWise.Deliverables.Api;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using PWTransmittalService;
using BTSTypes;
using System.Runtime.InteropServices;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        #region Transmittal Project Management

        /// <summary>
        /// The request comes from GetTransmittalProjectForDraftsRequest, and its Response is filled
        /// only by the ExecuteMultipartRequest call below, so the execute call must come before the
        /// result is read.
        /// </summary>
        protected virtual BTSTypes.Project GetTransmittalProjectForDrafts(ILogContext logScope, string bentleyConnectKey)
        {
            LogContextHelper.CreateProjectScope(logScope, "GetTransmittalProjectForDrafts", bentleyConnectKey);

            var getProjectRequest = this.GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey);

            //Triggers communication with server
            m_wsgClient.ExecuteMultipartRequest(new IGetAllRequestMessage<BTSTypes.Project>[] { getProjectRequest });

            // SingleOrDefault gives null when no project matched the key and throws if the server
            // returned more than one.
            return getProjectRequest.Response.SingleOrDefault();
        }

        /// <summary>
        /// Only builds the request: the projection asks for the project, its attributes, scheduling
        /// settings, participants with their user info and the project manager's email, filtered to
        /// the project whose Uri equals the key. The caller must execute it before reading
        /// Response.
        /// </summary>
        protected IGetAllRequestMessage<BTSTypes.Project> GetMinimalTransmittalProjectRequest(ILogContext logScope, string bentleyConnectKey)
        {
            logScope.Log("(GetMinimalTransmittalProject)Client.Projects.GetAllRequest ({0})", bentleyConnectKey);
            var request = this.m_wsgClient.Projects.GetAllRequest(bentleyConnectKey,
                            p => new
                            {
                                p,
                                p.Attributes,
                                p.SchedulingSettings,
                                Participants  = p.ProjectParticipants.Select(pp => new {Participant = pp, UserInfo = pp.UserInfo }),
                                ProjectManager = new {Account = p.ProjectManager.UserInfo.Email}
                            },
                            x => x.Uri == bentleyConnectKey);

            return request;
        }

        protected virtual BTSTypes.Project GetMinimalTransmittalProject(ILogContext logScope, string bentleyConnectKey)
        {
            var getProjectRequest = this.GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);

            //Triggers communication with server
            var scope = logScope.StartMultipleRequestScope("GetMinimalTransmittalProject", getProjectRequest);
            // Executing the scope sends the request; the response is read afterwards.
            scope.Execute(m_wsgClient);

            return getProjectRequest.Response.SingleOrDefault();
        }

        public TransmittalTypes.NotificationSetting GetProjectNotificationSetting(ILogContext logScope, int projectId, NotificationType type)
        {
            Guid pwProjectId;
            // The integer project id is resolved to its stored key; the out GUID is not used in
            // this method.
            string bcKey = GetExistingBcProjectId(projectId, out pwProjectId);

            logScope.Log("Client.NotificationSettings.Get ({0}, {1})", projectId, bcKey);
            // Both enum values are compared as integers.
            var result = m_wsgClient.NotificationSettings.Get(bcKey,
                x => (int)x.Type == (int)type);
            // A missing setting returns null instead of being passed to the translator.
            if (result == null)
            { return null; }
            return ProjectInfoTranslator.GetNotificationSetting(result);
        }

        #endregion

        #region PW Attributes

        /// <summary>
        /// Decides whether any attribute needs writing. Nothing is written in test mode, when a
        /// linked id is set that differs from the ProjectWise project, or when both a URI and a
        /// linked id already exist. For example, an empty linked id with a non-empty URI still
        /// reaches the overload, which then writes only PW_PROJ_ID.
        /// </summary>
        private void AddMissingAttributes(ILogContext logScope, string bcKey, string pwUri, Guid projectId, Guid linkedProjectId, Guid pwProjectId)
        {
            //Do not add PW Project attributes when in test mode
            if (IsTestMode())
            {
                return;
            }
            if (linkedProjectId != Guid.Empty && pwProjectId != linkedProjectId)
            {
                //if we are working with linked projects, user is responsible for adding/updating the attribute.
                return;
            }

            // The datasource is fetched here because the overload needs it to build the project
            // moniker.
            var ds = GetActiveProjectWiseDatasource();

            //Set PW_PROJ_URI if it doesn't currently exist
            if (!string.IsNullOrEmpty(pwUri) && linkedProjectId != Guid.Empty)
            {
                //We are all set
                return;
            }

            AddMissingAttributes(logScope.CreateScope("AddMissingAttributes ({0}, {1}, {2})", projectId, linkedProjectId, pwProjectId), ds, bcKey, pwUri, projectId, linkedProjectId, pwProjectId);
        }
        /// <summary>
        /// Queues PW_PROJ_URI (a moniker of the datasource and project GUID) when no URI exists,
        /// and PW_PROJ_ID when no linked id is set, then sends every queued request in one
        /// execution.
        /// </summary>
        private void AddMissingAttributes(ILogContext logScope, Datasource ds, string bcKey, string pwUri, Guid projectId, Guid linkedProjectId, Guid pwProjectId)
        {
            var scope = logScope.StartMultipleRequestScope("Add Attributes");

            if (String.IsNullOrEmpty(pwUri))
            {
                Moniker uri = new Moniker(ds, new ProjectId(pwProjectId));

                var attr = new BTSTypes.Attribute(uri.ToString()) { Name = "PW_PROJ_URI" };
                scope.Add(m_wsgClient.ProjectAttributes.CreateRequest(bcKey, attr.Name, attr.DataType, attr.Value, projectId));
            }

            //We're saving in PW Project ID, but only if the link id is not set.
            //If linked project id is set, we don't want to store it, since we don't have a good way of knowing what it really is.
            if (linkedProjectId == Guid.Empty)
            {
                var attr = new BTSTypes.Attribute(pwProjectId.ToString()) { Name = "PW_PROJ_ID" };
                scope.Add(m_wsgClient.ProjectAttributes.CreateRequest(bcKey, attr.Name, attr.DataType, attr.Value, projectId));
            }

            //Execute any applicable requests
            scope.Execute(m_wsgClient);
        }

        /// <summary>
        /// Removes the URI and storage attributes from the remote project identified by
        /// repositoryId, but only when its PW_PROJ_ID is empty or matches this ProjectWise project,
        /// so a project linked to another ProjectWise project keeps its attributes. PW_PROJ_ID
        /// itself is not deleted.
        /// </summary>
        public void RemoveProjectPwAttributes(ILogContext logScope, int projectId, string repositoryId)
        {
            logScope = LogContextHelper.CreatePWProjectScope(logScope, "RemoveProjectPwAttributes", projectId);

            Datasource ds = GetActiveProjectWiseDatasource();
            
            // Converts the local integer id into a ProjectId whose PersistentId is compared with
            // the stored link below.
            ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            //Get the project
            logScope.Log("Client.Projects.Get ({0})", repositoryId);
            var project = this.m_wsgClient.Projects.Get(repositoryId, p => p.Attributes, x => x.Uri == repositoryId);

            if (project == null)
            {
                // A project that cannot be found is an error, unlike the null returns of the
                // lookup methods above.
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            //Deletes project_uri if project_id matches
            if (project.Attributes.Length > 0)
            {
                var linkId = PWPackageBase.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");
                // An empty GUID from the lookup is handled the same as a match, so the attributes
                // are still deleted.
                if (linkId == Guid.Empty || linkId == pwProjectId.PersistentId)
                {
                    var scope = logScope.StartMultipleRequestScope("Delete Attributes");
                    //Execute Delete...
                    foreach (var attr in project.Attributes)
                    {
                        if (attr.Name == "PW_PROJ_URI" ||
                            attr.Name == "PW_PROJ_STORAGE")
                        {
                            scope.Add(m_wsgClient.ProjectAttributes.DeleteRequest(repositoryId, attr.Id));
                        }
                    }
                    // The scope is executed only when at least one matching attribute was queued.
                    if (scope.Any())
                    {
                        scope.Execute(m_wsgClient);
                    }
                }
            }


        }

        #endregion

    }
}
