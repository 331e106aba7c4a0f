/*
 * Defines the cover letter template entity, which links back to its owning project and to a file,
 * and a class that builds new templates in one of two ways. Create runs the inherited Create at
 * once with an optional token, while CreateRequest returns a create request message for later
 * execution. Both paths fill the same four properties from the same arguments and select them with
 * identical expressions.
 */
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class ProjectCoverLetterTemplate : BtsEntity
    {
        /// <summary>
        /// Gets or sets whether this instance is the default cover letter template.
        /// </summary>
        public bool IsDefault { get; set; }

        /// <summary>
        /// Gets or sets the description for this instance.
        /// </summary>
        public string? Description { get; set; }

        /// <summary>
        /// Backward relationship to the owning project; both creation paths set this to a new
        /// Project that holds only its Id.
        /// </summary>
        [RelatedClass("Proj_ProjCovLetTmpl", "Proj", Direction.Backward)]
        public Project? Project { get; set; }

        [RelatedClass("File_ProjCovLetTmpl", "File", Direction.Backward)]
        public File? File { get; set; }
    }

    /// <summary>
    /// ProjectCoverLetterTemplate class.
    /// </summary>
    public class ProjectCoverLetterTemplateClass : Class<ProjectCoverLetterTemplate>, IProjectCoverLetterTemplateClass
    {
        /// <summary>
        /// Construct an instance of ProjectCoverLetterTemplateClass.
        /// </summary>
        public ProjectCoverLetterTemplateClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Description defaults to null and isDefault to false, so the shortest call needs only the
        /// repository, the project id and the file id.
        /// </summary>
        public ProjectCoverLetterTemplate Create(
            string repositoryId,
            Guid projectId,
            Guid fileId,
            string? description = null,
            bool isDefault = false,
            string? authenticationToken = null)
        {
            var newInstance = new ProjectCoverLetterTemplate
            {
                Description = description,
                IsDefault = isDefault,
                Project = new Project { Id = projectId },
                File = new File { Id = fileId },
            };
            // Lists the four properties handed to the inherited Create together with the instance;
            // keep this list identical to the one in CreateRequest so both paths pass the same
            // properties.
            var propertyAccessExpression = (Expression<Func<ProjectCoverLetterTemplate, Object>>)(x => new
            {
                x.Description,
                x.IsDefault,
                x.Project,
                x.File,
            });

            return Create(repositoryId, newInstance, propertyAccessExpression, authenticationToken);
        }

        // For internal use.
        public ICreateRequestMessage<ProjectCoverLetterTemplate> CreateRequest(
            string repositoryId,
            Guid projectId,
            Guid fileId,
            string? description = null,
            bool isDefault = false)
        {
            var newInstance = new ProjectCoverLetterTemplate
            {
                Description = description,
                IsDefault = isDefault,
                Project = new Project { Id = projectId },
                File = new File { Id = fileId },
            };
            var propertyAccessExpression = (Expression<Func<ProjectCoverLetterTemplate, Object>>)(x => new
            {
                x.Description,
                x.IsDefault,
                x.Project,
                x.File,
            });

            // Returns the request message without running it, and unlike Create this method takes
            // no authentication token.
            return m_client.CreateRequest(newInstance, propertyAccessExpression, repositoryId);
        }
    }
}
