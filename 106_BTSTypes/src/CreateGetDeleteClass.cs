/*
 * Provides a generic base that gives one entity type T the full set of create, read and delete
 * calls against a WSGSharp Client. The constructor registers T with the client under a class name,
 * and every other member forwards to that same client, converting Guid ids to strings and
 * reordering arguments to match the client's signatures. Create and CreateRequest are protected so
 * subclasses choose which creation shapes to expose, while Get, GetAll and Delete are public.
 * Methods ending in Request return request message objects and take no authentication token; the
 * others return results directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using Newtonsoft.Json.Linq;
using WSGSharp;

namespace BTSTypes
{
    public abstract class CreateGetDeleteClass<T> where T: BtsEntity
    {
        protected readonly Client m_client;

        protected CreateGetDeleteClass(Client client, String className)
        {
            m_client = client;
            // Registration happens in the constructor, so T is registered for every derived
            // instance before any of its query or create methods can be called.
            client.RegisterType(typeof(T), className);
        }

        protected T Create(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            // Without an outExpression, the identity lambda x => x is passed as the output
            // selector; the four Create overloads differ only in whether input arrives as an
            // entity plus property expression or as a prebuilt expression builder, and whether the
            // caller picks the output selector.
            return m_client.Create(input, propertyAccessExpression, x => x, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, string authenticationToken = null)
        {
            return m_client.Create<T>(treeBuilder, x => x, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create(input, inExpression, outExpression, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create<T>(treeBuilder, outExpression, repositoryId, authenticationToken);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, IExpressionBuilder<T> treeBuilder)
        {
            return m_client.CreateRequest(treeBuilder, repositoryId);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression)
        {
            return m_client.CreateRequest(input, inExpression, repositoryId);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, bool ignoreNullValues = true)
        {
            // ignoreNullValues defaults to true and is forwarded unchanged; only this overload
            // exposes it, so the two shorter CreateRequest forms leave it to the client's own
            // handling.
            return m_client.CreateRequest(input, inExpression, outExpression, repositoryId, ignoreNullValues);
        }

        /// <summary>
        /// skipCount and topCount are unsigned, so negative paging values cannot be passed, and
        /// their default of 0 is forwarded to the client unchanged.
        /// </summary>
        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0,
            uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(predicate, repositoryId, skipCount, topCount, authenticationToken);
        }

        /// <summary>
        /// Because orderbyExpression defaults to null, a call with only a repository id resolves
        /// here, since every other GetAll overload requires an expression argument.
        /// </summary>
        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null,
            uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0,
            uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(propertyAccessExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0,
            uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(propertyAccessExpression, predicate, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(propertyAccessExpression, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, 
            uint skipCount = 0, uint topCount = 0)
        {
            // Overloads that take a property access expression call the six-argument client
            // GetAllRequest, filling an absent predicate or order-by with null; this one sends
            // (propertyAccessExpression, null, null, ...).
            return m_client.GetAllRequest(propertyAccessExpression, null, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate,
            uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, predicate, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, null, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0)
        {
            // Without a property access expression, the five-argument client overload is used
            // instead, with null for the missing order-by.
            return m_client.GetAllRequest(predicate, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public T Get(string repositoryId, Guid id, string authenticationToken = null)
        {
            // Guid ids are sent as Guid.ToString() text, whose default format is 32 hex digits in
            // hyphen-separated groups of 8-4-4-4-12. Get<T> is named explicitly because every
            // argument here is a string, so nothing else fixes T.
            return m_client.Get<T>(id.ToString(), repositoryId, authenticationToken);
        }

        public T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            return m_client.Get<T>(id.ToString(), propertyAccessExpression, repositoryId, authenticationToken);
        }

        public T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            // T is inferred from the predicate's expression type, so no explicit type argument is
            // written.
            return m_client.Get(predicate, repositoryId, authenticationToken);
        }

        public T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            return m_client.Get(propertyAccessExpression, predicate, repositoryId, authenticationToken);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression)
        {
            return m_client.GetRequest(id.ToString(), propertyAccessExpression, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id)
        {
            // The literal null has no type, so T must be named explicitly for the client call that
            // omits the property access expression.
            return m_client.GetRequest<T>(id.ToString(), null, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(predicate, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression)
        {
            return m_client.GetRequest(propertyAccessExpression, null, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(propertyAccessExpression, predicate, repositoryId);
        }

        public void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            // Only the id string, repository id and token reach the client; no existence check is
            // made here.
            m_client.Delete<T>(id.ToString(), repositoryId, authenticationToken);
        }

        public void Delete(string repositoryId, T input, string authenticationToken = null)
        {
            // An Id equal to Guid.Empty is rejected with an ArgumentException naming the input
            // parameter, before the client is called.
            if(input.Id == Guid.Empty)
                throw new ArgumentException("input.Id not assigned", "input");

            m_client.Delete<T>(input.Id.ToString(), repositoryId, authenticationToken);
        }

        /// <summary>
        /// Returns the client's delete request message and takes no authentication token, unlike
        /// Delete.
        /// </summary>
        public IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest<T>(id.ToString(), repositoryId);
        }

        public IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input)
        {
            // Same Guid.Empty check as Delete(T input), so no request message is built for an
            // empty id.
            if (input.Id == Guid.Empty)
                throw new ArgumentException("input.Id not assigned", "input");

            return m_client.DeleteRequest<T>(input.Id.ToString(), repositoryId);
        }
    }
}
