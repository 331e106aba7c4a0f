/*
 * Creates item attribute templates in a project's templates set. Each template carries a data
 * type, a file system attribute type, required and multi-value flags and predefined values, and
 * delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectSetItemAttributeTemplateClass : IOwnedClass<ProjectSetItemAttributeTemplate>
    {
        ProjectSetItemAttributeTemplate Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            FileSystemAttributeType fileSystemAttributeType,
            bool isValueRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid projectId,
            string authenticationToken = null);

        /// <summary>
        /// Takes the same values in the same order as Create minus the token; fsaType and
        /// isRequired fill the slots named fileSystemAttributeType and isValueRequired there.
        /// </summary>
        ICreateRequestMessage<ProjectSetItemAttributeTemplate> CreateRequest(string repositoryId,
            string name,
            AttributeDataType dataType,
            FileSystemAttributeType fsaType,
            bool isRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid projectId);
    }
}
