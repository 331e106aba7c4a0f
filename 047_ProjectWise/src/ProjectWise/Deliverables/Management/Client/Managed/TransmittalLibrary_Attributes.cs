/*
 * Keeps a deliverables management project's settings and its ProjectWise link attributes in step
 * with a ProjectWise project, using the client held in m_wsgClient. The overloads that take an int
 * project id resolve it to a repository key, and for sync also a project Guid, then delegate to
 * overloads that work on that key. CheckTransmittalProject reads the remote status and drops
 * homepage URLs that are not absolute http or https. It also reports the project as disabled when
 * the repository's PW_PROJ_ID attribute names a different project. SyncPWAttributes compares the
 * stored path, name and uri attributes with the current values and sends only the missing or
 * changed ones in one batched multi-request.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Sets PW project information
        /// </summary>
        public void SetProjectSettingsInformation(ILogContext logScope, int projectId, TransmittalTypes.PWProjectInfo oldInfo, TransmittalTypes.PWProjectInfo newInfo, bool isSnapshotMissing)
        {
            var _logScope = LogContextHelper.CreatePWProjectScope(logScope, "CheckTransmittalProject", projectId);

            var repositoryId = GetExistingBcProjectId(projectId);

            _logScope.Log("Client.Projects.Get ({0})", repositoryId);
            // The projection loads the project with its attribute names and ids and its nested
            // item attribute template sets in one request, so the translator gets them already
            // loaded.
            var project = m_wsgClient.Projects.Get(repositoryId, p => new
            {
                p = p,
                Attributes = p.Attributes.Select(a => new { Name = a.Name, Id = a.Id }),
                PackageItemAttributeTemplatesSets = p.PackageItemAttributeTemplatesSets.Select(s => new
                {
                    s = s,
                    ItemAttributeTemplates = s.ItemAttributeTemplates.Select(at => new
                    {
                        at = at,
                        Attributes = at.Attributes
                    })
                })
            }, x => x.Uri == repositoryId);
            // A missing project is an error here, whereas CheckTransmittalProject answers the same
            // case with a default status.
            if (project == null)
            {
                throw new Exception("404 - Not Found");
            }

            // Settings of a disabled project cannot be edited, so the call stops before anything
            // is written.
            if (project.IsEnabled == false)
            {
                throw new Exception(Properties.Resources.TransmittalLibrary_Editing_Settings_Disabled);
            }

            // Passes the previous and the new info, the loaded project and the missing-snapshot
            // flag; the actual update is made inside the translator.
            Helpers.ProjectInfoTranslator.UpdateProject(_logScope, repositoryId, m_wsgClient, oldInfo, newInfo,
                project, isSnapshotMissing);
        }

        /// <summary>
        /// Get information on deliverables management project
        /// </summary>
        /// <param name="logScope">Call scope used for logging purposes</param>
        /// <param name="projectId">PW project ID</param>
        /// <returns>PW PWDM project status</returns>
        public TransmittalTypes.PWTrProjectStatus CheckTransmittalProject(ILogContext logScope, int projectId)
        {
            var datasource = GetActiveProjectWiseDatasource();
            // The PersistentId of this project id is the Guid that the key-based overload later
            // compares with PW_PROJ_ID.
            var guid = (ProjectWise.Managed.Projects.ProjectId)datasource.Projects.MakeFromLocalId(projectId);
            string repositoryId = GetBCProjectId(datasource, guid);

            return CheckTransmittalProject(
                LogContextHelper.CreatePWProjectScope(logScope, "CheckTransmittalProject", projectId),
                repositoryId, guid.PersistentId);
        }

        /// <summary>
        /// Get information on deliverables management project
        /// </summary>
        /// <param name="logScope">Call scope used for logging purposes</param>
        /// <param name="bcProjectId">BC project ID</param>
        /// <param name="projectGuid">Project Guid</param>
        /// <returns>PW PWDM project status</returns>
        public TransmittalTypes.PWTrProjectStatus CheckTransmittalProject(ILogContext logScope, string bcProjectId, Guid projectGuid)
        {
            // A null key or one that is not a Guid yields a default-constructed status instead of
            // an exception, and no remote call is made.
            if (bcProjectId == null || !Guid.TryParse(bcProjectId, out Guid bcProjectIdGuid))
            {
                return new TransmittalTypes.PWTrProjectStatus();
            }

            logScope.Log("Client.Operations.CheckProject ({0})", bcProjectIdGuid);
            var status = m_wsgClient.Operations.CheckProject(bcProjectIdGuid);
            bool homepageAvailable = Uri.TryCreate(status.PWDMProjectHomepageUrl, UriKind.Absolute, out Uri uriResult)
                && (uriResult.Scheme == Uri.UriSchemeHttp || uriResult.Scheme == Uri.UriSchemeHttps);
            bool ppdHomepageAvailable = Uri.TryCreate(status.PPDProjectHomepageUrl, UriKind.Absolute, out Uri ppdUriResult)
                && (ppdUriResult.Scheme == Uri.UriSchemeHttp || ppdUriResult.Scheme == Uri.UriSchemeHttps);
            var result = new TransmittalTypes.PWTrProjectStatus
            {
                Exists = status.Exists,
                IsEnabled = status.IsEnabled && status.HaveAccess,
                HaveAccess = status.HaveAccess,
                CanIssue = status.CanIssue,
                PWDMProjectHomepageUrl = homepageAvailable ? status.PWDMProjectHomepageUrl : null,
                PPDProjectHomepageUrl = ppdHomepageAvailable ? status.PPDProjectHomepageUrl : null
            };
            // Skips the second request when the project is missing, disabled or inaccessible; the
            // result still carries the flags and the filtered URLs.
            if (status.Exists == false || status.IsEnabled == false || status.HaveAccess == false)
            {
                return result;
            }

            logScope.Log("Client.Projects.Get ({0})", bcProjectId);
            // Only the attributes are fetched, because they are all that the binding check below
            // needs.
            var project = m_wsgClient.Projects.Get(bcProjectId, x => x.Attributes, x => x.Uri == bcProjectId);

            // If the project is not found here, the partly built result is discarded and a default
            // status is returned.
            if (project == null)
            {
                return new TransmittalTypes.PWTrProjectStatus();
            }

            var pwIdGuid = TransmittalTypes.PWPackageBase.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");
            // IsEnabled stays true only if PW_PROJ_ID is Guid.Empty or equals projectGuid, so a
            // repository tied to another PW project is reported as disabled.
            result.IsEnabled &= pwIdGuid == Guid.Empty || pwIdGuid == projectGuid;

            return result;
        }

        /// <summary>
        /// Synchronizes the PW project path, name and uri attributes of the deliverables management project
        /// </summary>
        /// <param name="logScope">Call scope used for logging purposes</param>
        /// <param name="projectId">PW Project to process</param>
        /// <param name="currentPath">Actual project path</param>
        /// <param name="currentName">Actual project name</param>
        /// <param name="currentUri">Actual project uri</param>
        public void SyncPWAttributes(ILogContext logScope, int projectId, string currentPath, string currentName, string currentUri)
        {
            // Also yields the project Guid that the key-based overload needs for its binding
            // check.
            var bcKey = GetExistingBcProjectId(projectId, out Guid projectGuid);

            SyncPWAttributes(LogContextHelper.CreatePWProjectScope(logScope, "SyncPWAttributes", projectId),
                bcKey, projectGuid, currentPath, currentName, currentUri);
        }

        /// <summary>
        /// Synchronizes the PW project path, name and uri attributes of the deliverables management project
        /// </summary>
        /// <param name="logScope">Call scope used for logging purposes</param>
        /// <param name="bcKey">Business connect key of the project to process</param>
        /// <param name="projectGuid">Project Guid</param>
        /// <param name="currentPath">Actual project path</param>
        /// <param name="currentName">Actual project name</param>
        /// <param name="currentUri">Actual project uri</param>
        public void SyncPWAttributes(ILogContext logScope, string bcKey, Guid projectGuid, string currentPath, string currentName, string currentUri)
        {
            logScope.Log("wsgClient.Projects.Get ({0})", bcKey);

            // Id is projected as well because it is required to create any attribute that is
            // missing.
            var project = m_wsgClient.Projects.Get(bcKey,
                x => new { Id = x.Id, Attributes = x.Attributes }, x => x.Uri == bcKey);
            // An unknown key ends the sync quietly, without an error.
            if (project == null)
            {
                return;
            }

            Guid pwIdGuid = TransmittalTypes.PWPackageBase.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");
            // The same binding rule as in CheckTransmittalProject applies: the attributes of a
            // repository linked to a different PW project are left untouched.
            if (pwIdGuid == Guid.Empty || pwIdGuid == projectGuid)
            {
                List<BTSTypes.Attribute> attributesToUpdate = new List<BTSTypes.Attribute>();

                var projectPath = TransmittalTypes.PWPackageBase.GetStringProjectAttribute(project.Attributes, "PW_PROJ_PATH");
                // Queued when absent or different; for example, stored "\A\B" against current
                // "\A\C" queues PW_PROJ_PATH with "\A\C".
                if (projectPath == null || currentPath != projectPath)
                {
                    attributesToUpdate.Add(new BTSTypes.Attribute(currentPath)
                    {
                        Name = "PW_PROJ_PATH"
                    });
                }
                var projectName = TransmittalTypes.PWPackageBase.GetStringProjectAttribute(project.Attributes, "PW_PROJ_NAME");
                if (projectName == null || currentName != projectName)
                {
                    attributesToUpdate.Add(new BTSTypes.Attribute(currentName)
                    {
                        Name = "PW_PROJ_NAME"
                    });
                }
                var projectUri = TransmittalTypes.PWPackageBase.GetStringProjectAttribute(project.Attributes, "PW_PROJ_URI");
                if (projectUri == null || currentUri != projectUri)
                {
                    attributesToUpdate.Add(new BTSTypes.Attribute(currentUri)
                    {
                        Name = "PW_PROJ_URI"
                    });
                }

                if (attributesToUpdate.Count > 0)
                {
                    // Collects the requests so that all the attribute changes are sent together
                    // rather than one call each.
                    var multiRequestContext = logScope.StartMultipleRequestScope("Update Attributes");

                    foreach (var attribute in attributesToUpdate)
                    {
                        // Matches on both name and data type, so an existing attribute of the same
                        // name but another type is not reused and a new one is created;
                        // SingleOrDefault throws if two attributes match.
                        var attributeInRepository = project.Attributes.SingleOrDefault(a => a.Name == attribute.Name && a.DataType == attribute.DataType);
                        if (attributeInRepository != null)
                        {
                            // Only Value is sent in the update of the existing attribute.
                            multiRequestContext.Add(m_wsgClient.ProjectAttributes.UpdateRequest(bcKey, attributeInRepository.Id, new BTSTypes.ProjectAttribute()
                            {
                                Value = attribute.Value
                            }, x => x.Value));
                        }
                        else
                        {
                            // Creates the attribute on the project, using the Id fetched above.
                            multiRequestContext.Add(
                                m_wsgClient.ProjectAttributes.CreateRequest(bcKey, attribute.Name, attribute.DataType, attribute.Value, project.Id));
                        }
                    }
                    // Nothing reaches the repository until this point, when all the queued
                    // requests are executed together.
                    multiRequestContext.Execute(m_wsgClient);
                }
            }
        }
    }
}
