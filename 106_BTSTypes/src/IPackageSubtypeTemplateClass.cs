/*
 * Creates attribute templates for a package subtype within a templates set. Each template carries
 * required and multi-value flags and a collection of predefined values, and delete and update come
 * from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
    public interface IPackageSubtypeTemplateClass : IOwnedClass<PackageSubtypeTemplate>
    {
        PackageSubtypeTemplate Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            bool isValueRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid subtypeId,
            string authenticationToken = null);

        /// <summary>
        /// Takes the same values in the same order as Create minus the token; the slot Create calls
        /// isValueRequired is named isRequired here.
        /// </summary>
        ICreateRequestMessage<PackageSubtypeTemplate> CreateRequest(string repositoryId,
            string name,
            AttributeDataType dataType,
            bool isRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid subtypeId);
    }
}
