namespace Bentley.REST.Yarc.Interfaces.Builders
{
    using System.Collections.Generic;

    /// <summary>
    /// For updating a relationship.
    /// </summary>
    /// <typeparam name="TRepoEntity">The type of the repository entity.</typeparam>
    public interface IUpdateRelationshipBuilder<TRepoEntity>
        : IRepositoryOperationBuilder<TRepoEntity>
        where TRepoEntity : IWsgRepositoryEntity, new()
    {
        /// <summary>
        /// Targets an existing relationship to update its metadata.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="relatedEntityId">The related entity id.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> TargetExistingRelationship<TRelatedEntity>(string relatedEntityId, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Adds the specified new related entity to create a relationship between it and the entity being updated.
        /// The new related entity could have other nested entities within it as well.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="related">The related entity.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipToNew<TRelatedEntity>(TRelatedEntity related, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Adds the specified new related entities to create a relationship between all of them and the entity being updated.
        /// The new related entities could have other nested entities within them as well.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="related">The one or more related entities.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipsToNew<TRelatedEntity>(IEnumerable<TRelatedEntity> related, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Adds the specified existing related entity to create a relationship between it and the entity being updated.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="relatedEntityId">The related entity id.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipToExisting<TRelatedEntity>(string relatedEntityId, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Adds the specified existing related entities to create a relationship between them and the entity being updated.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="relatedEntityIds">The related entity ids.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipsToExisting<TRelatedEntity>(IEnumerable<string> relatedEntityIds, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Deletes the existing relationship to the specified related entity.
        /// Does not delete the related entity itself.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="relatedEntityId">The related entity id.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> DeleteRelationshipToExisting<TRelatedEntity>(string relatedEntityId, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();

        /// <summary>
        /// Deletes the existing relationship to each of the specified related entities.
        /// Does not delete the related entities themselves.
        /// </summary>
        /// <typeparam name="TRelatedEntity">The type of the related entity.</typeparam>
        /// <param name="relatedEntityIds">The related entity ids.</param>
        /// <param name="nestingOrder">The nesting order.</param>
        /// <returns>The chain.</returns>
        IUpdateRelationshipBuilder<TRepoEntity> DeleteRelationshipsToExisting<TRelatedEntity>(IEnumerable<string> relatedEntityIds, int nestingOrder = 0)
            where TRelatedEntity : IWsgRepositoryEntity, new();
    }
}
