using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Builders.WsgBuilders;
using Bentley.REST.Yarc.Exceptions;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Yarc.Events;

namespace Bentley.REST.Yarc
{
    /// <summary>
    /// Base class for all Wsg repositories.
    /// Provides common services for retrieving, updating, creations and deleting WSG instances.
    /// </summary>
    public class WsgRepository : IWsgRepository
    {
        /// <summary>
        /// This class contains all the information needed for establishing all the connection with and WSG server.
        /// Any of the changes to it will be available to the connection classes that were given this object.
        /// </summary>
        public WsgRepositoryContext RepositoryContext { get; }

        /// <summary>
        /// Initializes the repository.
        /// </summary>
        /// <param name="context">Connection information for the WSG server: server Uri, service version and repository identifier.</param>
        public WsgRepository(WsgRepositoryContext context)
        {
            RepositoryContext = context;
        }

        public IWsgRepository TargetRepositoryIdentifier(string repositoryIdentifier)
        {
            return new WsgRepository(new WsgRepositoryContext(RepositoryContext.RepositoryUri, RepositoryContext.ServiceVersion, repositoryIdentifier) { Events = RepositoryContext.Events });
        }

        /// <summary>
        /// Creates a builder that queries for GET in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that this query will return as the respective results.</typeparam>
        /// <returns></returns>
        public IGetBuilder<TRepoEntity> GetAll<TRepoEntity>()
                where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new GetBuilder<TRepoEntity>(RepositoryContext);
        }


        /// <summary>
        /// Creates a builder that queries for GET in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that this query will return as the respective results.</typeparam>
        /// <param name="id"> The id to target.</param>
        /// <returns></returns>
        public IGetBuilder<TRepoEntity> Get<TRepoEntity>(string id)
                where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new GetBuilder<TRepoEntity>(RepositoryContext, id);
        }

        /// <summary>
        /// Creates a builder that queries for POST in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that will be inserted.</typeparam>
        /// <param name="entity"> The instance that will be inserted.</param>
        /// <param name="includeInstanceId"> Should the InstanceId of entity be inserted as well? In most cases it should not be.</param>
        /// <returns></returns>
        public IInsertBuilder<TRepoEntity> Insert<TRepoEntity>(TRepoEntity entity, bool includeInstanceId = false)
                    where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new InsertBuilder<TRepoEntity>(RepositoryContext, entity, includeInstanceId);
        }

        public IInsertBuilder<TRepoEntity> Insert<TRepoEntity>(TRepoEntity entity, Dictionary<string, string> requestOptions, bool includeInstanceId=false)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new InsertBuilder<TRepoEntity>(RepositoryContext, entity, includeInstanceId)
            {
                RequestOptions = requestOptions
            };
        }

        /// <summary>
        /// Creates a builder that queries for PUT in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that will be updated</typeparam>
        /// <param name="id"> The id that will be targetted</param>
        /// <returns></returns>
        public IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(string id)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new UpdateBuilder<TRepoEntity>(RepositoryContext, id);
        }

        public IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(string id, Dictionary<string, string> requestOptions)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new UpdateBuilder<TRepoEntity>(RepositoryContext, id)
            {
                RequestOptions = requestOptions
            };
        }

        /// <summary>
        /// Creates a builder that queries for PUT in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that will be updated</typeparam>
        /// <param name="entity"> The instance that will be updated.</param>
        /// <returns></returns>
        public IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(TRepoEntity entity)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new UpdateBuilder<TRepoEntity>(RepositoryContext, entity);
        }

        /// <summary>
        /// Creates a builder that queries for PUT in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity"> The type that will be updated</typeparam>
        /// <param name="entity"> The instance that will be updated.</param>
        /// <param name="requestOptions">Additional arguments to pass along to the request. </param>
        /// <returns></returns>
        public IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(TRepoEntity entity, Dictionary<string, string> requestOptions)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new UpdateBuilder<TRepoEntity>(RepositoryContext, entity)
            {
                RequestOptions = requestOptions
            };
        }

        /// <summary>
        /// Creates a builder that queries for DELETE in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity">The type that will be deleted.</typeparam>
        /// <param name="id">The instance Id that will be deleted.</param>
        /// <returns></returns>
        public IDeleteBuilder<TRepoEntity> Delete<TRepoEntity>(string id)
                where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new DeleteBuilder<TRepoEntity>(RepositoryContext, id);
        }

        /// <summary>
        /// Creates a builder that queries for DELETE in WSG.
        /// </summary>
        /// <typeparam name="TRepoEntity">The type that will be deleted.</typeparam>
        /// <param name="entity">The instance that will be deleted.</param>
        /// <returns></returns>
        public IDeleteBuilder<TRepoEntity> Delete<TRepoEntity>(TRepoEntity entity)
            where TRepoEntity : IWsgRepositoryEntity, new()
        {
            return new DeleteBuilder<TRepoEntity>(RepositoryContext, entity.InstanceId);
        }
    }
}
