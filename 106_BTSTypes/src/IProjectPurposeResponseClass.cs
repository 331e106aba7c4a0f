/*
 * Creates response options for a project purpose, identified either by ids or by a ProjectPurpose
 * object. Delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectPurposeResponseClass : IOwnedClass<ProjectPurposeResponse>
    {
        /// <summary>
        /// The id form needs both projectPurposeId and projectId.
        /// </summary>
        ProjectPurposeResponse Create(string repositoryId,
            string Name,
            ResponseType Type,
            Guid projectPurposeId,
            Guid projectId,
            string authenticationToken = null);

        /// <summary>
        /// The object form takes the ProjectPurpose instance in place of the two ids.
        /// </summary>
        ProjectPurposeResponse Create(string repositoryId,
            string name,
            ResponseType type,
            ProjectPurpose projectPurpose,
            string authenticationToken = null);

        /// <summary>
        /// A request builder exists for the id form only.
        /// </summary>
        ICreateRequestMessage<ProjectPurposeResponse> CreateRequest(string repositoryId,
            string Name,
            ResponseType Type,
            Guid projectPurposeId,
            Guid projectId);
    }
}
