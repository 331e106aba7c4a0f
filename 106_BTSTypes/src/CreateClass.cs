/*
 * Base class for creators of one entity type: the constructor registers T under a class name on
 * the shared client, and each protected overload forwards the entity or an expression builder, the
 * property selection and the repository to that client. Create overloads send the request and
 * return the resulting T. CreateRequest overloads only build a request message for the caller to
 * send later.
 */
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public abstract class CreateClass<T> where T : BtsEntity
    {
        protected readonly Client m_client;

        /// <summary>
        /// Registration runs once per instance, at construction, so the client has T's class name
        /// before any derived class issues a create.
        /// </summary>
        protected CreateClass(Client client, string className)
        {
            m_client = client;
            client.RegisterType(typeof(T), className);
        }

        /// <summary>
        /// The identity lambda x =&gt; x is passed as the output expression, so the result comes
        /// back as the whole entity rather than a projection.
        /// </summary>
        protected T Create(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
            => m_client.Create(input, propertyAccessExpression, x => x, repositoryId, authenticationToken);

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, string authenticationToken = null)
            => m_client.Create<T>(treeBuilder, x => x, repositoryId, authenticationToken);

        protected T Create(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string authenticationToken = null)
            => m_client.Create(input, inExpression, outExpression, repositoryId, authenticationToken);

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string authenticationToken = null)
            => m_client.Create<T>(treeBuilder, outExpression, repositoryId, authenticationToken);

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, IExpressionBuilder<T> treeBuilder)
            => m_client.CreateRequest(treeBuilder, repositoryId);

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression)
            => m_client.CreateRequest(input, inExpression, repositoryId);

        /// <summary>
        /// ignoreNullValues defaults to true and is handed to the client unchanged; the other
        /// CreateRequest overloads do not pass it at all.
        /// </summary>
        protected ICreateRequestMessage<T> CreateRequest(
            string repositoryId,
            T input,
            Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression,
            bool ignoreNullValues = true)
            => m_client.CreateRequest(input, inExpression, outExpression, repositoryId, ignoreNullValues);
    }
}
