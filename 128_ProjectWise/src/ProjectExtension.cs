using System;

namespace ProjectWise
{
    /// <summary>
    /// Helper class for project
    /// </summary>
    public static class ProjectExtension
    {
        /// <summary>
        /// Provides an easier way to get subproject information by providing default values
        /// </summary>
        /// <param name="projects"></param>
        /// <param name="parent">Identifier of the parent project, or NULL to search for top level projects.</param>
        /// <param name="name">Project name, including wildcard. (all projects)</param>
        /// <param name="recursive">Specifies if the search should also include all sub-levels of the query level.
        /// The result array retains the tree order set in ProjectWise.</param>
        /// <returns></returns>
        public static Project.Properties[] SelectChilds(this Projects projects, ProjectId parent = null, string name = null, bool recursive = false)
        {
            return projects.SelectChilds(parent, name, recursive);
        }

        /// <summary>
        /// A more friendly version of the 'Create' method
        /// </summary>
        /// <param name="projects"></param>
        /// <param name="type">Type of the project folder to create.</param>
        /// <param name="storageid">Storage ID</param>
        /// <param name="name">The project name to assign.</param>
        /// <param name="parent">Identifier of the parent project. For top level projects this parameter must be NULL.</param>
        /// <param name="description">An optional description field for the project.</param>
        /// <param name="envId">The ID of the environment folder.</param>
        /// <param name="id">Specifies the id for the new project. The provided identifier must be a valid GUID otherwise the
        /// exception "ProjectWise.InvalidArgumentException" is thrown. If there is already one item in the datasource
        /// with the given id the exception "ProjectWise.ObjectNotUniqueException" is thrown.</param>
        /// <param name="workflowId">The ID of the workflow that will be assigned to the newly created project.</param>
        /// <param name="managerType">Specifies the type of manager associated with a newly created project. The storage server
        /// is the default manager for a new project but this parameter can be set to Project, ItemType or Application to
        /// specify an explicit manager for the new project.</param>
        /// <param name="managerId">The ID of the manager that will be assigned to the newly created project.</param>
        /// <returns></returns>
        public static ProjectId Create(this Projects projects, Project.Type type, int storageid, string name,
                                        ProjectId parent = null, string description = null,
                                        int? envId = null,
                                        Guid? id = null,
                                        int? workflowId = null,
                                        Project.ManagerType? managerType = null, int? managerId = null)
        {
            return projects.Create(type, storageid, name, parent, description, envId, id, workflowId, managerType, managerId);
        }

        /// <summary>
        /// Modifies the meta data of a project.
        /// </summary>
        /// <param name="projects"></param>
        /// <param name="project">The project document.</param>
        /// <param name="name">The project name.</param>
        /// <param name="description">The project description.</param>
        /// <param name="envId">Specifies an alternative environment folder that defines the concrete set of fields
        /// managed for the project. The environment folder must be located in the same datasource as the project itself.</param>
        public static void Modify(this Projects projects, ProjectId project,
            string name = null, string description = null, int? envId = null)
        {
            projects.Modify(project, name, description, envId);
        }

        /// <summary>
        /// Retrieves the association between a project and a connection service project.
        /// </summary>
        /// <param name="projects"></param>
        /// <param name="projectId">The ProjectWise project ID.</param>
        /// <param name="properties">A reference to the Project.Properties, previously obtained with the
        /// Project.QueryProperties function.</param>
        /// <returns>The connect project's id, or NULL if there is no association.</returns>
        public static Guid? GetConnectAssociation(this Projects projects, ProjectId projectId, Project.Properties properties = null)
        {
            return projects.GetConnectAssociation(projectId, properties);
        }
    }
}
