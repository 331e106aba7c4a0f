/*
 * Registers a file as a cover letter template of a project, either directly or as a request
 * message.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// Interface to a ProjectCoverLetterTemplate class
    /// </summary>
    public interface IProjectCoverLetterTemplateClass : IClass<ProjectCoverLetterTemplate>
    {
        /// <summary>
        /// description defaults to null and isDefault to false, so a caller must pass true
        /// explicitly to ask for a default template.
        /// </summary>
        ProjectCoverLetterTemplate Create(string repositoryId,
            Guid projectId,
            Guid fileId,
            string description = null,
            bool isDefault = false,
            string authenticationToken = null);

        ICreateRequestMessage<ProjectCoverLetterTemplate> CreateRequest(string repositoryId,
            Guid projectId,
            Guid fileId,
            string description = null,
            bool isDefault = false);
    }
}
