/*
 * Creates attributes on a project as a string with an AttributeDataType, as a generic value, or as
 * a request message. Delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectAttributeClass : IOwnedClass<ProjectAttribute>
    {
        ProjectAttribute Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid projectId,
            string authenticationToken = null);

        ICreateRequestMessage<ProjectAttribute> CreateRequest(string repositoryId,
            string name, AttributeDataType dataType,
            string value,
            Guid projectId);

        /// <summary>
        /// The generic form has no request-building counterpart; only the string form does.
        /// </summary>
        ProjectAttribute Create<T>(string repositoryId,
            string name,
            T value,
            Guid projectId,
            string authenticationToken = null);
    }
}
