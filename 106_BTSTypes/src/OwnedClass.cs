/*
 * Serves as a base for entity wrappers whose updates must carry an extra expression supplied by
 * the subclass, while creation forwards to a WSGSharp Client as in the sibling base classes.
 * Update and UpdateRequest each get a fresh builder from the client, let the subclass add its
 * expression for the id through AddOwnerUpdateExpression, then add the caller's properties and
 * hand the builder to the client. Deletion is left abstract for subclasses.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public abstract class OwnedClass<T> where T : BtsEntity
    {
        protected readonly Client m_client;

        public abstract void Delete(string repositoryId, Guid id, string authenticationToken = null);

        public abstract IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

        /// <summary>
        /// Called by both update paths on a newly created builder, before the caller's properties
        /// are added; the override receives the same id that is being updated.
        /// </summary>
        protected abstract void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<T> exprBuilder);

        protected OwnedClass(Client client, string className)
        {
            m_client = client;
            client.RegisterType(typeof(T), className);
        }

        protected T Create(string repositoryId, T input, System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            // The identity lambda x => x is passed as the output selector when the caller gives
            // none.
            return m_client.Create(input, propertyAccessExpression, x => x, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, string authenticationToken = null)
        {
            return m_client.Create<T>(treeBuilder, x => x, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, T input, System.Linq.Expressions.Expression<Func<T, object>> inExpression, System.Linq.Expressions.Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create(input, inExpression, outExpression, repositoryId, authenticationToken);
        }

        protected T Create(string repositoryId, IExpressionBuilder<T> treeBuilder, System.Linq.Expressions.Expression<Func<T, object>> outExpression, string authenticationToken = null)
        {
            return m_client.Create(treeBuilder, outExpression, repositoryId, authenticationToken);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, IExpressionBuilder<T> treeBuilder)
        {
            return m_client.CreateRequest(treeBuilder, repositoryId);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, System.Linq.Expressions.Expression<Func<T, object>> inExpression)
        {
            return m_client.CreateRequest(input, inExpression, repositoryId);
        }

        protected ICreateRequestMessage<T> CreateRequest(string repositoryId, T input, System.Linq.Expressions.Expression<Func<T, object>> inExpression, System.Linq.Expressions.Expression<Func<T, object>> outExpression, bool ignoreNullValues = true)
        {
            return m_client.CreateRequest(input, inExpression, outExpression, repositoryId, ignoreNullValues);
        }

        public void Update(string repositoryId, Guid id, T input, System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            var exprBuilder = m_client.CreateExpressionBuilder<T>();
            // The subclass contribution is added first and input's selected properties second,
            // both into one builder, so a single client call carries them together.
            AddOwnerUpdateExpression(id, exprBuilder);
            exprBuilder.Add(input, propertyAccessExpression);
            // The id string from Guid.ToString() names the item to update; nothing is returned,
            // unlike UpdateRequest.
            m_client.Update(id.ToString(), exprBuilder, repositoryId, authenticationToken);
        }

        public ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, System.Linq.Expressions.Expression<Func<T, object>> inExpression)
        {
            // Delegates with a null outExpression, so both UpdateRequest forms share the builder
            // steps below.
            return UpdateRequest(repositoryId, id, input, inExpression, null);
        }

        public ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, System.Linq.Expressions.Expression<Func<T, object>> inExpression,
            System.Linq.Expressions.Expression<Func<T, object>> outExpression)
        {
            var exprBuilder = m_client.CreateExpressionBuilder<T>();
            AddOwnerUpdateExpression(id, exprBuilder);
            exprBuilder.Add(input, inExpression);
            // Returns the client's request message and takes no authentication token, unlike
            // Update.
            return m_client.UpdateRequest(id.ToString(), exprBuilder, outExpression, repositoryId);
        }
    }
}
