/*
 * Gives an entity type T a typed front over the shared WSGSharp Client: construction registers T
 * under a class name, and every member then forwards to the client, moving repositoryId to the
 * client's parameter order. Entity ids are Guid here and are turned into strings with ToString
 * before each call. Create, Get, GetAll, Update and Delete hand back results and accept an
 * optional authentication token, while the matching Request members return a request message
 * object and take no token. Overloads that take a whole entity in place of an id first require its
 * Id to be assigned.
 */
using System;
using System.Linq.Expressions;
using System.Collections.Generic;
using System.Linq;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// Abstract, so a concrete subclass per entity supplies the class name. T is limited to
    /// BtsEntity, which gives the Id property that the id-less overloads read.
    /// </summary>
    public abstract class Class<T> where T : BtsEntity
    {
        /// <summary>
        /// Passed in rather than created here, so the same client can back several subclasses; set
        /// once in the constructor and used by every member.
        /// </summary>
        protected readonly Client m_client;

        protected Class(Client client, string className)
        {
            m_client = client;
            // Registration runs on every construction, before any forwarding member can be called,
            // tying typeof(T) to className in the client.
            client.RegisterType(typeof(T), className);
        }

        /// <summary>
        /// Protected, like every Create and CreateRequest overload, so a subclass decides whether
        /// creation is exposed at all. The identity lambda x =&gt; x is passed as the out
        /// expression, beside the given property expression.
        /// </summary>
        protected T Create(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            return m_client.Create(input, propertyAccessExpression, x => x, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Builder variant: the expression builder stands in for an entity instance, and the out
        /// expression is again the identity lambda.
        /// </summary>
        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, string authenticationToken = null)
        {
            return m_client.Create<T>(treeBuilder, x => x, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Same as the first overload but with separate in and out expressions instead of the
        /// identity lambda.
        /// </summary>
        protected T Create(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create(input, inExpression, outExpression, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Builder variant with an explicit out expression; the other Create overloads pass x =&gt;
        /// x at this position instead.
        /// </summary>
        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create<T>(treeBuilder, outExpression, repositoryId, authenticationToken);
        }
        /*
         * CreateRequest
         */

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, IExpressionBuilder<T> treeBuilder)
        {
            // Mirrors the Create overloads but returns an ICreateRequestMessage<T> and carries no
            // authentication token.
            return m_client.CreateRequest(treeBuilder, repositoryId);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression)
        {
            return m_client.CreateRequest(input, inExpression, repositoryId);
        }

        /// <summary>
        /// ignoreNullValues defaults to true here and is passed through unchanged; the two shorter
        /// overloads do not pass it at all.
        /// </summary>
        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, bool ignoreNullValues = true)
        {
            return m_client.CreateRequest(input, inExpression, outExpression, repositoryId, ignoreNullValues);
        }

        /*
         * GetAll
         */
        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            // skipCount and topCount are uint, so negative paging values cannot be passed; both
            // default to 0 and are forwarded as given.
            return m_client.GetAll<T>(predicate, repositoryId, skipCount, topCount, authenticationToken);
        }

        /// <summary>
        /// Because orderbyExpression defaults to null, a call with only a repository id, such as
        /// GetAll("repo"), binds to this overload: every other GetAll needs at least one more
        /// argument.
        /// </summary>
        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(propertyAccessExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(propertyAccessExpression, predicate, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            // Unlike most neighbouring calls, this one and the call below omit the explicit type
            // argument and let it be inferred from the expressions.
            return m_client.GetAll(propertyAccessExpression, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll<T>(predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            return m_client.GetAll(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
        }

        /*
         * GetAllRequest
         */

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0)
        {
            // The casts give each null a delegate type, so the call binds to the client overload
            // taking property, predicate and ordering expressions, here with no predicate and no
            // ordering.
            return m_client.GetAllRequest<T>(propertyAccessExpression, (Expression<Func<T, bool>>)null, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0)
        {
            // Predicate given, ordering cast to a typed null; the next overload does the reverse.
            return m_client.GetAllRequest<T>(propertyAccessExpression, predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest<T>(propertyAccessExpression, (Expression<Func<T, bool>>)null, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        /// <summary>
        /// Predicate-only variants use a different client overload that takes no property
        /// expression; only the ordering is null here.
        /// </summary>
        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest<T>(predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest<T>(predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        /*
         * Get
         */

        public T Get(string repositoryId, Guid id, string authenticationToken = null)
        {
            // Guid.ToString with no format gives the hyphenated 32-digit form, and that string is
            // the id the client receives.
            return m_client.Get<T>(id.ToString(), repositoryId, authenticationToken);
        }

        public T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            return m_client.Get<T>(id.ToString(), propertyAccessExpression, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Looks up by predicate instead of id; what happens on zero or several matches is up to
        /// the client call.
        /// </summary>
        public T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            return m_client.Get(predicate, repositoryId, authenticationToken);
        }

        public T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            return m_client.Get(propertyAccessExpression, predicate, repositoryId, authenticationToken);
        }

        /*
         * GetRequest
         */

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression)
        {
            return m_client.GetRequest<T>(id.ToString(), propertyAccessExpression, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id)
        {
            // The typed null for the property expression keeps this on the same client overload as
            // the GetRequest above it.
            return m_client.GetRequest<T>(id.ToString(), (Expression<Func<T, object>>)null, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(predicate, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression)
        {
            // No predicate: the null cast keeps the call on the overload that takes both a
            // property expression and a predicate.
            return m_client.GetRequest<T>(propertyAccessExpression, (Expression<Func<T, bool>>)null, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(propertyAccessExpression, predicate, repositoryId);
        }

        /*
         * Update
         */

        public virtual T Update(string repositoryId, Guid id, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            // The explicit id names the target; input.Id is never read, so it may differ from id
            // or be unassigned without error.
            return m_client.Update(id.ToString(), input, propertyAccessExpression, repositoryId, authenticationToken);
        }

        public virtual T Update(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            // An Id still at default(Guid), the value a Guid holds before assignment, throws
            // ArgumentException naming input before the client is reached. The same guard appears
            // in every overload that takes an entity instead of an id.
            if (input.Id == default(Guid)) throw new ArgumentException("input.Id not assigned", nameof(input));

            return m_client.Update(input.Id.ToString(), input, propertyAccessExpression, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Virtual like every Update and UpdateRequest overload, so a subclass can change update
        /// handling for its entity while Create, Get and Delete stay fixed.
        /// </summary>
        public virtual T Update(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, string authenticationToken = null)
        {
            return m_client.Update(id.ToString(), exprBuilder, repositoryId, authenticationToken);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression)
        {
            // Explicit-id request variants, like the explicit-id Update, do not check input.Id.
            return m_client.UpdateRequest(id.ToString(), input, inExpression, outExpression, repositoryId);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression)
        {
            // The target id comes from input here, so it must be assigned before the request is
            // built.
            if (input.Id == default(Guid)) throw new ArgumentException("input.Id not assigned", nameof(input));
            
            return m_client.UpdateRequest(input.Id.ToString(), input, inExpression, outExpression, repositoryId);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, Expression<Func<T, object>> outExpression)
        {
            // Builder plus out expression; the shorter builder overload below passes neither input
            // nor out expression.
            return m_client.UpdateRequest(id.ToString(), exprBuilder, outExpression, repositoryId);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression)
        {
            // In-expression only, with no out expression forwarded, so the client's own overload
            // for that case is used.
            return m_client.UpdateRequest(id.ToString(), input, inExpression, repositoryId);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression)
        {
            if (input.Id == default(Guid)) throw new ArgumentException("input.Id not assigned", nameof(input));

            return m_client.UpdateRequest(input.Id.ToString(), input, inExpression, repositoryId);
        }

        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder)
        {
            return m_client.UpdateRequest(id.ToString(), exprBuilder, repositoryId);
        }

        /*
         * Delete
         */

        public void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            // Only the id string and repository reach the client; whether a missing entity raises
            // an error is left to the client.
            m_client.Delete<T>(id.ToString(), repositoryId, authenticationToken);
        }

        public void Delete(string repositoryId, T input, string authenticationToken = null)
        {
            // Only input.Id is used; no other data from the entity is passed to the client.
            if (input.Id == default(Guid)) throw new ArgumentException("input.Id not assigned", nameof(input));

            m_client.Delete<T>(input.Id.ToString(), repositoryId, authenticationToken);
        }

        /*
         * DeleteRequest
         */

        public IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id)
        {
            // Returns an IDeleteRequestMessage<T> without a token, like the other request
            // builders.
            return m_client.DeleteRequest<T>(id.ToString(), repositoryId);
        }

        public IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input)
        {
            // Same guard as Delete, so an entity without an assigned Id throws before the request
            // message is built.
            if (input.Id == default(Guid)) throw new ArgumentException("input.Id not assigned", nameof(input));

            return m_client.DeleteRequest<T>(input.Id.ToString(), repositoryId);
        }
    }
}
