/*
 * Builds dashboard rows for a project's transmittals and can also return the permissions of the
 * project's participants. Both public methods resolve the active datasource and convert the local
 * project id. They then hand off to a GetTransmittalsDisplayInfo overload that takes the
 * datasource and the converted id. The permissions variant also looks up the project on WsgClient
 * by its existing connect key and maps each participant's flags to a PWTrInternalPerson.
 */
using System.Collections.Generic;
using System.Linq;
using TransmittalLib;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfoAndPermissions(int projectId,
            ProjectTransmittalListType type, ListFilterType filter, IEnumerable<System.Guid> packagesIds, out PWInternalParticipantPermissions permissions)
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            var projId = ds.Projects.MakeFromLocalId(projectId);
            var repositoryId = this.GetExistingBCProjectId(ds, projId);
            // Permissions stay null when no rows come back or no matching project is found, so
            // callers must handle null.
            permissions = null;

            var result = GetTransmittalsDisplayInfo(ds, projId, type, filter, packagesIds);

            // The remote project lookup runs only when at least one transmittal row exists.
            if (result != null && result.Length > 0)
            {
                // SingleOrDefault gives null when no project has this BentleyConnectKey and throws
                // if more than one does.
                var currentProject = this.WsgClient.Projects.GetAll(repositoryId,
                    x => new
                    {
                        ProjectManager = x.ProjectManager.Account.Email,
                        Participants = x.ProjectParticipants.Select(pp => new { pp, pp.Account })
                    },
                    x => x.BentleyConnectKey == repositoryId, 0, 0, null).SingleOrDefault();
                if (currentProject != null)
                {
                    // The manager's email is read once so that each participant's IsProjOwner flag
                    // is a plain email comparison.
                    var projectManager = currentProject.ProjectManager == null ? null : currentProject.ProjectManager.Account.Email;
                    // Only Users is filled from the project's participants, with
                    // ParticipationRoles joined by commas; Participants and Roles are always empty
                    // arrays.
                    permissions = new PWInternalParticipantPermissions()
                    {
                        Users = currentProject.ProjectParticipants == null ? new PWTrInternalPerson[0] : currentProject.ProjectParticipants
                            .Select(pp => new PWTrInternalPerson()
                            {
                                Id = pp.Id,
                                IsProjOwner = pp.Account.Email == projectManager,
                                AllowAssignRole = pp.AllowAssignRole,
                                AllowCreateProject = pp.AllowCreateProject,
                                CreateTransmittal = pp.CanCreateTransmittal,
                                DeleteTransmittal = pp.CanDeleteTransmittal,
                                EditTransmittal = pp.CanEditTransmittal,
                                Email = pp.Account.Email,
                                HasAdditionalFunc = pp.HasAdditionalFunc,
                                HasSystemAdmin = pp.HasSystemAdmin,
                                IssueTransmittal = pp.CanIssueTransmittal,
                                Name = pp.Account.Name,
                                ParticipationRoles = string.Join(",", pp.ParticipationRoles),
                                UpdateTransmittalStatus = pp.CanUpdateTransmittalStatus
                            }).ToArray(),
                        Participants = new PWTrParticipant[0],
                        Roles = new PWTrRole[0]
                    };
                }
            }

            return result;
        }

        /// <summary>
        /// This overload returns the same rows without querying participants or permissions.
        /// </summary>
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(int projectId,
           ProjectTransmittalListType type, ListFilterType filter, IEnumerable<System.Guid> packagesIds)
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            var projId = ds.Projects.MakeFromLocalId(projectId);

            return GetTransmittalsDisplayInfo(ds, projId, type, filter, packagesIds);
        }
    }
}
