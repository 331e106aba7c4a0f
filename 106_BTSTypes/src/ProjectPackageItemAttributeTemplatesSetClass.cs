/*
 * Manages package item attribute template sets that belong to a project: it creates one under a
 * project, deletes one by id together with its owner key, and registers the owner property when
 * the owner changes. Delete and DeleteRequest build the same key and the same owner selector.
 * Delete calls the client directly with a token, while DeleteRequest returns a request message for
 * later execution.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// ProjectPackageItemAttributeTemplatesSetClass.
    /// </summary>
    public class ProjectPackageItemAttributeTemplatesSetClass : OwnedClass<ProjectPackageItemAttributeTemplatesSet>, IProjectPackageItemAttributeTemplatesSetClass
    {
        /// <summary>
        /// Construct an instance of ProjectPackageItemAttributeTemplatesSetClass.
        /// </summary>
        public ProjectPackageItemAttributeTemplatesSetClass(Client client, string className)
            : base(client, className)
        {
        }

        /// <summary>
        /// Create an instance of ProjectPackageItemAttributeTemplatesSet.
        /// </summary>
        public ProjectPackageItemAttributeTemplatesSet Create(
            string repositoryId,
            string name,
            PackageItemAttributeTemplatesSetType type,
            Guid projectId, 
            string? authenticationToken = null)
        {
            // The owning project is given as a new Project that holds only the caller's projectId.
            var newInstance = new ProjectPackageItemAttributeTemplatesSet
            {
                Name = name,
                Type = type,
                Project = new Project { Id = projectId },
            };
            // Selects Project, Type and Name as the properties passed to the inherited Create
            // together with the new instance.
            var propertyAccessExpression = (Expression<Func<ProjectPackageItemAttributeTemplatesSet, object>>)(x => new
            {
                x.Project,
                x.Type,
                x.Name,
            });
            return Create(repositoryId, newInstance, propertyAccessExpression, authenticationToken);
        }

        /// <summary>
        /// Delete an instance of ProjectPackageItemAttributeTemplatesSet.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string? authenticationToken = null)
        {
            // The key fills only Project, which matches the single Project.Id path selected below;
            // the instance being deleted is named separately by id.ToString().
            var key = new ProjectPackageItemAttributeTemplatesSet
            {
                Project = new Project { Id = Guid.Empty },
            };
            Expression<Func<ProjectPackageItemAttributeTemplatesSet, object>> owningModelProperties = x => x.Project.Id;
            m_client.Delete(id.ToString(), key, owningModelProperties, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Produce a request to delete an instance of ProjectPackageItemAttributeTemplatesSet.
        /// </summary>
        public override IDeleteRequestMessage<ProjectPackageItemAttributeTemplatesSet> DeleteRequest(
            string repositoryId,
            Guid id)
        {
            var key = new ProjectPackageItemAttributeTemplatesSet
            {
                Project = new Project { Id = Guid.Empty },
            };
            // Here the lambda returns Guid rather than object, so the expression tree has no
            // boxing conversion around Project.Id.
            Expression<Func<ProjectPackageItemAttributeTemplatesSet, Guid>> owningModelProperties = x => x.Project.Id;
            return m_client.DeleteRequest(id.ToString(), key, owningModelProperties, repositoryId);
        }

        /// <summary>
        /// Add assignment of new owner to given expression builder.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<ProjectPackageItemAttributeTemplatesSet> exprBuilder)
        {
            // The builder receives a template with Project filled in and a selector for the whole
            // Project property rather than just Project.Id.
            var template = new ProjectPackageItemAttributeTemplatesSet
            {
                Project = new Project { Id = Guid.Empty },
            };
            var updateProperty = (Expression<Func<ProjectPackageItemAttributeTemplatesSet, object>>)(x => x.Project);

            exprBuilder.Add(template, updateProperty);
        }
    }
}
