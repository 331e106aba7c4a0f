/*
 * Models an item attribute template that belongs to a package subtype's template set, and the
 * class that creates and deletes such templates through the client. Each request builds a
 * PackageSubtypeTemplate whose PackageSubtypeTemplatesSet holds a set id and a nested
 * PackageSubtype id. A projection then sends these two as SetId and ProjectId, next to any other
 * fields. Create and Delete send at once, while CreateRequest and DeleteRequest only build
 * messages.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;
using System.Collections.Generic;
using System;
using System.Linq.Expressions;

namespace BTSTypes
{
    /// <summary>
    /// Adds to ItemTemplate the owning set, tagged with a relationship name, a class name and
    /// Direction.ToClass.
    /// </summary>
    public class PackageSubtypeTemplate : ItemTemplate
    {
        [RelatedClass("PckgItemAttrTmplsSet_PckgItemAttrTmpl", "PckgItemAttrTmplsSet", WSGSharp.Direction.ToClass)]
        public PackageSubtypeTemplatesSet PackageSubtypeTemplatesSet { get; set; }
    }

    public class PackageSubtypeTemplateClass : OwnedClass<PackageSubtypeTemplate>, IPackageSubtypeTemplateClass
    {
        public PackageSubtypeTemplateClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Always sends FileSystemAttributeType.None. The subtype id travels under the name
        /// ProjectId, so setId S and subtypeId T go out as SetId = S and ProjectId = T.
        /// </summary>
        public PackageSubtypeTemplate Create(string repositoryId, string name, AttributeDataType dataType, bool isValueRequired, bool isMultiValue, ICollection<PredefinedValue> predefinedValues, Guid setId, Guid subtypeId, string authenticationToken = null)
        {
            return Create(repositoryId, new PackageSubtypeTemplate { Name = name, DataType = dataType, FileSystemAttributeType = FileSystemAttributeType.None, IsValueRequired = isValueRequired, IsMultiValue = isMultiValue, PredefinedValues = predefinedValues, PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { Id = setId, PackageSubtype = new PackageSubtype { Id = subtypeId } } }, x => new { x.Name, x.DataType, x.FileSystemAttributeType, x.IsValueRequired, x.IsMultiValue, x.PredefinedValues, SetId = x.PackageSubtypeTemplatesSet.Id, ProjectId = x.PackageSubtypeTemplatesSet.PackageSubtype.Id }, authenticationToken);
        }

        /// <summary>
        /// Same payload as Create, with isRequired filling IsValueRequired, but returns an unsent
        /// message and takes no authentication token.
        /// </summary>
        public ICreateRequestMessage<PackageSubtypeTemplate> CreateRequest(string repositoryId, string name, AttributeDataType dataType, bool isRequired, bool isMultiValue, ICollection<PredefinedValue> predefinedValues, Guid setId, Guid subtypeId)
        {
            return m_client.CreateRequest(new PackageSubtypeTemplate { Name = name, DataType = dataType, IsValueRequired = isRequired, IsMultiValue = isMultiValue, FileSystemAttributeType = FileSystemAttributeType.None, PredefinedValues = predefinedValues, PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { Id = setId, PackageSubtype = new PackageSubtype { Id = subtypeId } } }, x => new { x.Name, x.DataType, x.FileSystemAttributeType, x.IsValueRequired, x.IsMultiValue, x.PredefinedValues, SetId = x.PackageSubtypeTemplatesSet.Id, ProjectId = x.PackageSubtypeTemplatesSet.PackageSubtype.Id }, repositoryId);
        }

        /// <summary>
        /// The id is sent as a string. It goes with a template whose nested set and subtype ids are
        /// Guid.Empty, read through the same SetId and ProjectId projection as in Create.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(id.ToString(), new PackageSubtypeTemplate { PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { Id = Guid.Empty, PackageSubtype = new PackageSubtype { Id = Guid.Empty } } }, x => new { SetId = x.PackageSubtypeTemplatesSet.Id, ProjectId = x.PackageSubtypeTemplatesSet.PackageSubtype.Id }, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Builds the same delete message as Delete without sending it.
        /// </summary>
        public override IDeleteRequestMessage<PackageSubtypeTemplate> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(id.ToString(), new PackageSubtypeTemplate { PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { Id = Guid.Empty, PackageSubtype = new PackageSubtype { Id = Guid.Empty } } }, x => new { SetId = x.PackageSubtypeTemplatesSet.Id, ProjectId = x.PackageSubtypeTemplatesSet.PackageSubtype.Id }, repositoryId);
        }

        /// <summary>
        /// Adds to an update the SetId/ProjectId projection used by Delete, over a template whose
        /// two nested ids are Guid.Empty.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<PackageSubtypeTemplate> exprBuilder)
        {
            exprBuilder.Add(new PackageSubtypeTemplate { PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { Id = Guid.Empty, PackageSubtype = new PackageSubtype { Id = Guid.Empty } } }, x => new { SetId = x.PackageSubtypeTemplatesSet.Id, ProjectId = x.PackageSubtypeTemplatesSet.PackageSubtype.Id });
        }
    }
}
