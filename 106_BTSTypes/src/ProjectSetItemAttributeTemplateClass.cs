/*
 * Manages attribute templates that belong to a package item attribute templates set, which in turn
 * belongs to a project, so every operation carries two owner ids: the set id and the project id.
 * Create runs the inherited Create with a token, while CreateRequest returns a request message,
 * and both build the same instance and property list. Delete, DeleteRequest and
 * AddOwnerUpdateExpression each use a key or template with the nested set and project filled in,
 * together with a selector that names SetId and ProjectId.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// ProjectSetItemAttributeTemplate class.
    /// </summary>
    public class ProjectSetItemAttributeTemplateClass : OwnedClass<ProjectSetItemAttributeTemplate>, IProjectSetItemAttributeTemplateClass
    {
        /// <summary>
        /// Constructor for ProjectSetItemAttributeTemplateClass.
        /// </summary>
        public ProjectSetItemAttributeTemplateClass(Client client, string className)
            : base(client, className)
        {
        }

        /// <summary>
        /// CreateProject a ProjectSetItemAttributeTemplate in the given repository.  The owner of the newly
        /// created instance will be the indicated setId.
        /// </summary>
        public ProjectSetItemAttributeTemplate Create(
            string repositoryId,
            string name,
            AttributeDataType dataType,
            FileSystemAttributeType fileSystemAttributeType,
            bool isValueRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid projectId, 
            string? authenticationToken = null)
        {
            // The owner is a new set object that holds only setId, and its own Project holds only
            // projectId; this nesting matches the two-level ownership.
            var newInstance = new ProjectSetItemAttributeTemplate
            {
                Name = name,
                DataType = dataType,
                FileSystemAttributeType = fileSystemAttributeType,
                IsValueRequired = isValueRequired,
                IsMultiValue = isMultiValue,
                PredefinedValues = predefinedValues,
                PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet
                {
                    Id = setId,
                    Project = new Project { Id = projectId },
                },
            };
            // Flattens the owner path into SetId and ProjectId members; for setId S and projectId
            // P, the selected object holds SetId = S and ProjectId = P next to the six template
            // properties.
            var propertyAccessExpression = (Expression<Func<ProjectSetItemAttributeTemplate, Object>>)(x =>
                new
                {
                    x.Name,
                    x.DataType,
                    x.FileSystemAttributeType,
                    x.IsValueRequired,
                    x.IsMultiValue,
                    x.PredefinedValues,
                    SetId = x.PackageItemAttributeTemplatesSet.Id,
                    ProjectId = x.PackageItemAttributeTemplatesSet.Project.Id,
                });

            return Create(repositoryId, newInstance, propertyAccessExpression, authenticationToken);
        }

        // For internal use.
        public ICreateRequestMessage<ProjectSetItemAttributeTemplate> CreateRequest(
            string repositoryId,
            string name,
            AttributeDataType dataType,
            FileSystemAttributeType fsaType,
            bool isRequired,
            bool isMultiValue,
            ICollection<PredefinedValue> predefinedValues,
            Guid setId,
            Guid projectId)
        {
            // Assigns the same values as Create, in a different order, with fsaType and isRequired
            // in place of fileSystemAttributeType and isValueRequired; the order of an object
            // initializer does not change the result.
            var newInstance = new ProjectSetItemAttributeTemplate
            {
                Name = name,
                DataType = dataType,
                IsValueRequired = isRequired,
                IsMultiValue = isMultiValue,
                FileSystemAttributeType = fsaType,
                PredefinedValues = predefinedValues,
                PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet
                {
                    Id = setId,
                    Project = new Project { Id = projectId },
                },
            };
            // Must match the selector in Create so that both paths pass the same properties under
            // the same SetId and ProjectId names.
            var propertyAccessExpression = (Expression<Func<ProjectSetItemAttributeTemplate, Object>>)(x =>
                new
                {
                    x.Name,
                    x.DataType,
                    x.FileSystemAttributeType,
                    x.IsValueRequired,
                    x.IsMultiValue,
                    x.PredefinedValues,
                    SetId = x.PackageItemAttributeTemplatesSet.Id,
                    ProjectId = x.PackageItemAttributeTemplatesSet.Project.Id,
                });

            // Returns the request without running it and without an authentication token.
            return m_client.CreateRequest(newInstance, propertyAccessExpression, repositoryId);
        }

        /// <summary>
        /// Delete an instance of ProjectSetItemAttributeTemplate.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string? authenticationToken = null)
        {
            // The key fills both levels of the owner path, the set Id and that set's Project Id,
            // because the selector below reaches through both.
            var key = new ProjectSetItemAttributeTemplate
            {
                PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet
                {
                    Id = Guid.Empty,
                    Project = new Project { Id = Guid.Empty },
                },
            };

            // Owner key selector that names SetId and ProjectId the same way the create
            // expressions do.
            Expression<Func<ProjectSetItemAttributeTemplate, Object>> owningModelProperties = x =>
                new
                {
                    SetId = x.PackageItemAttributeTemplatesSet.Id,
                    ProjectId = x.PackageItemAttributeTemplatesSet.Project.Id,
                };

            // The instance to delete is identified by id.ToString(), while the key and selector
            // describe its owner path.
            m_client.Delete(id.ToString(), key, owningModelProperties, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Create a request to delete an instance of ProjectSetItemAttributeTemplate.
        /// </summary>
        public override IDeleteRequestMessage<ProjectSetItemAttributeTemplate> DeleteRequest(string repositoryId, Guid id)
        {
            var key = new ProjectSetItemAttributeTemplate
            {
                PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet
                {
                    Id = Guid.Empty,
                    Project = new Project { Id = Guid.Empty },
                },
            };

            // Passes the same two-id selector inline rather than through a variable; the key is
            // built exactly as in Delete.
            return m_client.DeleteRequest(id.ToString(), key, x =>
                new
                {
                    SetId = x.PackageItemAttributeTemplatesSet.Id,
                    ProjectId = x.PackageItemAttributeTemplatesSet.Project.Id,
                }, repositoryId);
        }

        /// <summary>
        /// Add assignment of new owner to given expression builder.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<ProjectSetItemAttributeTemplate> exprBuilder)
        {
            // Template for the owner update, filled on both levels in the same way as the delete
            // key.
            var template = new ProjectSetItemAttributeTemplate
            {
                PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet
                {
                    Id = Guid.Empty,
                    Project = new Project { Id = Guid.Empty },
                },
            };

            // The set class registers x.Project, but here the owner is selected as the pair SetId
            // and ProjectId.
            Expression<Func<ProjectSetItemAttributeTemplate, Object>> updateProperty = x => new
            {
                SetId = x.PackageItemAttributeTemplatesSet.Id,
                ProjectId = x.PackageItemAttributeTemplatesSet.Project.Id,
            };

            exprBuilder.Add(template, updateProperty);
        }
    }

}
