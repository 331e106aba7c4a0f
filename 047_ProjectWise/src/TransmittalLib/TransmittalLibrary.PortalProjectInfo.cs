/*
 * Builds the portal project information used for a transmittal from a local datasource project id.
 * The local id is resolved to a persistent project and its connect key, which is used to query the
 * WSG client for the project with its settings, participants, purposes, templates and current
 * matrix expanded. If the query returns nothing, metadata is fetched by key through a separate
 * operation. Otherwise, inactive participants are dropped, the project code is checked and a
 * settings snapshot is loaded. Both paths end in one translation call.
 */
namespace TransmittalLib
{
    using System;
    using System.Linq;
    using BTSTypes;
    using BRIRIBEX.Model.Enum;

    using ProjectWise;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using TransmittalLib.Helpers;

    /// <summary>
    /// Uploads transmittal to the server for sending
    /// </summary>
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Returns the translated project info and, through projectGuid, the persistent id of the
        /// local project; it throws when the remote fetch also finds no project.
        /// </summary>
        private TransmittalTypes.PWProjectInfo GetPortalProjectInfo(int projectId, Datasource ds, out Guid projectGuid)
        {
            var projectId1 = ds.Projects.MakeFromLocalId(projectId);
            projectGuid = projectId1.PersistentId;

            var bentleyConnectKey = GetExistingBCProjectId(ds, projectId1);
            // The projection lists each related collection to load with the project;
            // SingleOrDefault yields null when no project has the key and throws if more than one
            // does.
            var project = WsgClient.Projects.GetAll(
                bentleyConnectKey,
                x =>
                    new {x, x.Attributes, x.NumberingSettings, x.NotificationSettings, CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new {p, p.File}),
                        Purposes = x.Purposes.Select(p => new {p, p.Responses}),
                        ProjectManager = new {Account = new {x.ProjectManager.Account.Email}},
                        DocumentController = new {Account = new {x.DocumentController.Account.Email}},
                        Participants = x.ProjectParticipants.Select(pp => new {pp, pp.Account}),

                        PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new {s,
                            ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new {a, a.Attributes})}),

                        CurrentDxMatrix = new {x.CurrentDxMatrix, x.CurrentDxMatrix.Rows, x.CurrentDxMatrix.File.Name}
                    },
                x => x.BentleyConnectKey == bentleyConnectKey,
                0, 0, null).SingleOrDefault();

            // Stays null on the remote-fetch path, so the translator then gets no settings
            // snapshot.
            SyncSnapshot settingsSnapshot = null;
            if (project == null)
            {
                // Для проектов, отсутствующих в локальной БД требуется скачать метаданные с WSG сервера
                var getProjectResult = WsgClient.Operations.GetProjectByBcKey(new Guid(bentleyConnectKey), null);
                if (getProjectResult == null)
                    throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.ErrorProjectNotFound);
                project = getProjectResult.Project;
                // Only the manager's email comes from the operation result, wrapped in a new
                // participant and account.
                project.ProjectManager = new ProjectParticipant { Account = new Account { Email = getProjectResult.ManagerEmail } };
            }
            else
            {
                // Отфильтровываем неактивных участников
                project.ProjectParticipants = project.ProjectParticipants.Where(x => x.IsActive).ToArray();
                // Проверяем код проекта на соответствие шаблону
                CheckProjectCode(bentleyConnectKey, projectId, project.Id, project.Code);

                // Загружаем настройки рассылки из WSG-сервера
                settingsSnapshot = SyncSnapshot.Load(WsgClient, bentleyConnectKey, project.Id).Result;
            }

            // CurrentUser and the resolved project id are passed whichever path produced the
            // project.
            return ProjectInfoTranslator.ReadProjectInfo(project, CurrentUser, projectId1, settingsSnapshot);
        }
    }
}
