/*
 * Gives read and delete access to entities of type T; every method forwards its arguments to the
 * client passed to the constructor, which also registers T under a class name there. The optional
 * parts of a query (a property selection, a filter predicate, an ordering, and skip/top counts)
 * can be combined in any subset, and each overload picks the matching client call. Methods ending
 * in Request only build request messages, while the others send and return results. Only the
 * sending overloads accept an authentication token.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public abstract class GetDeleteClass<T> where T : BtsEntity
    {
        /// <summary>
        /// Readonly shared client, so derived classes can use it but never replace it.
        /// </summary>
        protected readonly Client m_client;

        protected GetDeleteClass(Client client, string className)
        {
            m_client = client;
            client.RegisterType(typeof(T), className);
        }

        #region GetAll methods

        /// <summary>
        /// skipCount and topCount are uint values defaulting to 0 and pass through unchanged in
        /// every GetAll overload, so their meaning is decided by the client.
        /// </summary>
        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, bool>> predicate,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(predicate, repositoryId, skipCount, topCount, authenticationToken);

        /// <summary>
        /// Because orderbyExpression is optional here, a call of GetAll(repositoryId) alone binds
        /// to this overload and passes a null ordering.
        /// </summary>
        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);

        /// <summary>
        /// A lambda returning bool, such as x =&gt; x.Active, binds to the predicate overload
        /// rather than this one, because its bool return type converts to Func&lt;T, bool&gt;
        /// better than to Func&lt;T, object&gt;.
        /// </summary>
        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(
                propertyAccessExpression, 
                repositoryId, 
                skipCount, 
                topCount, 
                authenticationToken);

        /// <summary>
        /// From here on the repository moves after the expressions in the client call, matching the
        /// client's own parameter order.
        /// </summary>
        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(
                propertyAccessExpression,
                predicate,
                repositoryId,
                skipCount,
                topCount,
                authenticationToken);

        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(
                propertyAccessExpression, 
                orderbyExpression,
                repositoryId, 
                skipCount, 
                topCount, 
                authenticationToken);

        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(
                predicate,
                orderbyExpression,
                repositoryId,
                skipCount,
                topCount,
                authenticationToken);

        /// <summary>
        /// The complete form, where selection, predicate and ordering are all given; each shorter
        /// GetAll overload forwards a subset of these arguments.
        /// </summary>
        public IEnumerable<T> GetAll(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null)
            => m_client.GetAll(
                propertyAccessExpression,
                predicate,
                orderbyExpression,
                repositoryId,
                skipCount,
                topCount,
                authenticationToken);

        /// <summary>
        /// The typed null casts steer the call to the client's three-expression GetAllRequest and
        /// mark the predicate and ordering as absent; an untyped null would not tell the compiler
        /// which parameter type is meant.
        /// </summary>
        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);

        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(propertyAccessExpression, predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);

        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, orderbyExpression, repositoryId, skipCount, topCount);

        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);

        /// <summary>
        /// With no selection, this targets the client's two-expression GetAllRequest instead, with
        /// a typed null standing for the missing ordering.
        /// </summary>
        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, bool>> predicate,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);

        public IGetAllRequestMessage<T> GetAllRequest(
            string repositoryId,
            Expression<Func<T, bool>> predicate,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0)
            => m_client.GetAllRequest(predicate, orderbyExpression, repositoryId, skipCount, topCount);

        #endregion GetAll methods

        #region Get methods

        /// <summary>
        /// The Guid is sent as its default string form, for example 8-4-4-4 hyphenated hex. The
        /// explicit &lt;T&gt; is needed because neither the string nor the repository argument lets
        /// the compiler infer T.
        /// </summary>
        public T Get(string repositoryId, Guid id, string authenticationToken = null)
            => m_client.Get<T>(id.ToString(), repositoryId, authenticationToken);

        public T Get(
            string repositoryId,
            Guid id,
            Expression<Func<T, object>> propertyAccessExpression,
            string authenticationToken = null)
            => m_client.Get(id.ToString(), propertyAccessExpression, repositoryId, authenticationToken);

        /// <summary>
        /// Here T is inferred from the predicate's type, so no explicit type argument is needed.
        /// </summary>
        public T Get(
            string repositoryId,
            Expression<Func<T, bool>> predicate, 
            string authenticationToken = null)
            => m_client.Get(predicate, repositoryId, authenticationToken);

        public T Get(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate,
            string authenticationToken = null)
            => m_client.Get(propertyAccessExpression, predicate, repositoryId, authenticationToken);

        /// <summary>
        /// The selection narrows which properties come back for the single item with this id.
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest(
            string repositoryId,
            Guid id,
            Expression<Func<T, object>> propertyAccessExpression)
            => m_client.GetRequest(id.ToString(), propertyAccessExpression, repositoryId);

        /// <summary>
        /// With only an id given, both the explicit &lt;T&gt; and the typed null selection are
        /// required, because no argument carries T for inference.
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest(
            string repositoryId,
            Guid id)
            => m_client.GetRequest<T>(id.ToString(), (Expression<Func<T, object>>)null, repositoryId);

        public ISingleItemRequestMessage<T> GetRequest(
            string repositoryId,
            Expression<Func<T, bool>> predicate)
            => m_client.GetRequest(predicate, repositoryId);

        /// <summary>
        /// The typed null predicate selects the client's selection-plus-predicate GetRequest with
        /// no filter applied.
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression)
            => m_client.GetRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, repositoryId);

        public ISingleItemRequestMessage<T> GetRequest(
            string repositoryId,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate)
            => m_client.GetRequest(propertyAccessExpression, predicate, repositoryId);
        #endregion Get methods

        #region Delete methods

        /// <summary>
        /// These members forward to the client exactly as DeleteClass&lt;T&gt; does. The Guid
        /// overloads pass any value, including Guid.Empty, while the entity overloads reject an
        /// unassigned Id.
        /// </summary>
        public void Delete(
            string repositoryId,
            Guid id,
            string authenticationToken = null)
            => m_client.Delete<T>(id.ToString(), repositoryId, authenticationToken);

        public void Delete(
            string repositoryId,
            T input,
            string authenticationToken = null)
        {
            // The check runs before the client is called, so an entity whose Id was never set
            // throws ArgumentException naming input, and nothing is sent.
            if (input.Id == default(Guid))
                throw new ArgumentException($"{nameof(input)}.Id not assigned", nameof(input));

            m_client.Delete<T>(input.Id.ToString(), repositoryId, authenticationToken);
        }

        public IDeleteRequestMessage<T> DeleteRequest(
            string repositoryId,
            Guid id)
            => m_client.DeleteRequest<T>(id.ToString(), repositoryId);

        public IDeleteRequestMessage<T> DeleteRequest(
            string repositoryId,
            T input)
        {
            // Uses the same guard as Delete, so no request message is built for an entity whose Id
            // is still Guid.Empty.
            if (input.Id == default(Guid))
                throw new ArgumentException($"{nameof(input)}.Id not assigned", nameof(input));

            return m_client.DeleteRequest<T>(input.Id.ToString(), repositoryId);
        }

        #endregion Delete methods
    }
}
