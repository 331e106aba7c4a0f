using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class ProjectAttribute : Attribute
    {
        /// <summary>
        /// Get/set the owning Project for this Attribute.
        /// </summary>
        [RelatedClass("Proj_Attrs", "Proj", Direction.Backward)]
        public Project? Project { get; set; }
    }

    /// <summary>
    /// ProjectAttribute class.
    /// </summary>
    public class ProjectAttributeClass : OwnedClass<ProjectAttribute>, IProjectAttributeClass
    {
        /// <summary>
        /// Construct an instance of ProjectAttributeClass.
        /// </summary>
        public ProjectAttributeClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Create a new scalar-valued ProjectAttribute in the given repository.  The owner of the newly
        /// created instance will be the indicated projectId.
        /// </summary>
        public ProjectAttribute Create(string repositoryId, string name, AttributeDataType dataType, string value, Guid projectId, string? authenticationToken = null)
        {
            var newAttribute = new ProjectAttribute
            {
                Project = new Project { Id = projectId },
                Name = name,
                DataType = dataType,
                Value = value,
            };
            var propertyAccessExpression = (Expression<Func<ProjectAttribute, Object>>)(x => new
            {
                x.Project,
                x.Name,
                x.DataType,
                x.Value,
            });

            return Create(repositoryId, newAttribute, propertyAccessExpression, authenticationToken);
        }

        // For internal use.
        public ICreateRequestMessage<ProjectAttribute> CreateRequest(
            string repositoryId,
            string name, AttributeDataType dataType,
            string value, Guid projectId)
        {
            var newAttribute = new ProjectAttribute
            {
                Project = new Project { Id = projectId },
                Name = name,
                DataType = dataType,
                Value = value,
            };
            var expr = (Expression<Func<ProjectAttribute, Object>>)(x => new
            {
                x.Project,
                x.Name,
                x.DataType,
                x.Value,
            });

            return m_client.CreateRequest(newAttribute, expr, repositoryId);
        }

        /// <summary>
        /// Create a new non-scalar-valued ProjectAttribute in the given repository.  The owner of the newly
        /// created instance will be the indicated projectId.  The attribute is created with
        /// its SetValue method using the given value.
        /// </summary>
        public ProjectAttribute Create<T>(string repositoryId, string name, T value, Guid projectId, string? authenticationToken = null)
        {
            var newAttribute = new ProjectAttribute
            {
                Project = new Project { Id = projectId },
                Name = name,
            };
            newAttribute.SetValue(value);

            var propertyAccessExpression = (Expression<Func<ProjectAttribute, Object>>)(x => new
            {
                x.Project,
                x.Name,
                x.DataType,
                x.Value,
            });

            return Create(repositoryId, newAttribute, propertyAccessExpression, authenticationToken);
        }

        /// <summary>
        /// Delete an instance of ProjectAttribute.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string? authenticationToken = null)
        {
            var key = new ProjectAttribute { Project = new Project { Id = Guid.Empty } };
            Expression<Func<ProjectAttribute, object>> owningModelProperties = x => x.Project.Id;

            m_client.Delete(id.ToString(), key, owningModelProperties, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Create a request to delete an instance of ProjectAttribute.
        /// </summary>
        public override IDeleteRequestMessage<ProjectAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            var key = new ProjectAttribute { Project = new Project { Id = Guid.Empty } };
            Expression<Func<ProjectAttribute, Guid>> owningModelProperties = x => x.Project.Id;

            return m_client.DeleteRequest(id.ToString(), key, owningModelProperties, repositoryId);
        }

        /// <summary>
        /// Add assignment of new owner to given expression builder.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<ProjectAttribute> exprBuilder)
        {
            var template = new ProjectAttribute { Project = new Project { Id = Guid.Empty } };
            var updateProperty = (Expression<Func<ProjectAttribute, Object>>)(x => x.Project);

            exprBuilder.Add(template, updateProperty);
        }
    }
}
