/*
 * Creates purposes owned by a project, either at once through the inherited Create or as a request
 * message for later execution. Both public Create overloads choose a property list and pass it
 * into one private overload, which builds the instance. The three flags are therefore always set
 * on the instance, but they appear in the selected properties only when the caller uses the
 * overload that takes them.
 */
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// ProjectPurposeClass.
    /// </summary>
    public class ProjectPurposeClass : Class<ProjectPurpose>, IProjectPurposeClass
    {
        /// <summary>
        /// Construct an instance of ProjectPurposeClass.
        /// </summary>
        public ProjectPurposeClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// CreateProject a new instance of ProjectPurpose under the indicated project.
        /// </summary>
        public ProjectPurpose Create(string repositoryId, string name, Guid project, string? authenticationToken = null)
        {
            // Lists only Name and Project, so the three flags that the call below sets to false
            // are not among the selected properties.
            var propertyAccessExpression = (Expression<Func<ProjectPurpose, Object>>)(x => new
            {
                x.Name,
                x.Project,
            });

            // A call with eight arguments matches only the private overload, which receives false
            // for the acknowledge, response and confidential flags.
            return Create(repositoryId, name, project, false, false, false, propertyAccessExpression, authenticationToken);
        }

        /// <summary>
        /// Works like the shorter overload but also selects the three flags; for example,
        /// Create(repo, name, id, true, false, false) builds a purpose with IsAcknowledgeRequired
        /// true and the other two flags false, and all three are selected.
        /// </summary>
        public ProjectPurpose Create(string repositoryId,
                                     string name,
                                     Guid project,
                                     bool isAcknowledgeRequired,
                                     bool isResponseRequired,
                                     bool isConfidential,
                                     string? authenticationToken = null)
        {

            var propertyAccessExpression = (Expression<Func<ProjectPurpose, Object>>)(x => new
            {
                x.Name,
                x.Project,
                x.IsAcknowledgeRequired,
                x.IsResponseRequired,
                x.IsConfidential,
            });

            return Create(repositoryId, name, project, isAcknowledgeRequired, isResponseRequired, isConfidential,
                propertyAccessExpression, authenticationToken);
        }

        /// <summary>
        /// Builds the instance from the arguments and hands it to the inherited Create; expr
        /// decides which of its properties are passed along.
        /// </summary>
        private ProjectPurpose Create(string repositoryId,
                                      string name,
                                      Guid project,
                                      bool isAcknowledgeRequired,
                                      bool isResponseRequired,
                                      bool isConfidential,
                                      Expression<Func<ProjectPurpose, Object>> expr,
                                      string? authenticationToken = null)
        {
            var newInstance = new ProjectPurpose
            {
                Name = name,
                Project = new Project { Id = project },
                IsAcknowledgeRequired = isAcknowledgeRequired,
                IsResponseRequired = isResponseRequired,
                IsConfidential = isConfidential,
            };

            // With four arguments and a ProjectPurpose in second place, this call binds to the
            // inherited Create and not back to this overload.
            return Create(repositoryId,
                          newInstance,
                          expr,
                          authenticationToken);
        }

        /// <summary>
        /// Make a request to create a new instance of ProjectPurpose with a name,
        /// acknowledge requirement and project.  For internal use.
        /// </summary>
        public ICreateRequestMessage<ProjectPurpose> CreateRequest(string repositoryId,
                                                                   string name,
                                                                   Guid project,
                                                                   bool isAcknowledgeRequired,
                                                                   bool isResponseRequired,
                                                                   bool isConfidential)
        {
            // Builds the same instance as the private Create does; when a property is added,
            // update both places together.
            var newInstance = new ProjectPurpose
            {
                Name = name,
                Project = new Project { Id = project },
                IsAcknowledgeRequired = isAcknowledgeRequired,
                IsResponseRequired = isResponseRequired,
                IsConfidential = isConfidential,
            };

            var propertyAccessExpression = (Expression<Func<ProjectPurpose, Object>>)(x => new
            {
                x.Name,
                x.Project,
                x.IsAcknowledgeRequired,
                x.IsResponseRequired,
                x.IsConfidential,
            });

            // Takes no authentication token and returns the message without running it.
            return m_client.CreateRequest(newInstance,
                                          propertyAccessExpression,
                                          repositoryId);
        }
    }
}
