using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public abstract class CreateGetUpdateClass<T> where T : BtsEntity
    {
	    protected readonly Client m_client;

	    protected CreateGetUpdateClass(Client client, string className)
	    {
		    m_client = client;
		    client.RegisterType(typeof(T), className);
	    }

	    protected T Create(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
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
			return m_client.CreateRequest(input, inExpression, outExpression, repositoryId, ignoreNullValues);
		}

		#region GetAll method

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="predicate">Filter</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(predicate, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(propertyAccessExpression, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="predicate">Filter</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(propertyAccessExpression, predicate, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(propertyAccessExpression, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="predicate">Filter</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Http Get of all of object of type T
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="predicate">Filter</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
		{
			return m_client.GetAll(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount, authenticationToken);
		}

		/// <summary>
		/// Generates request message for Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0)
		{
			return m_client.GetAllRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
		}

		/// <summary>
		/// Generates request message for Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="predicate">Filter</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
        }

		/// <summary>
		/// Generates request message Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, orderbyExpression, repositoryId, skipCount, topCount);
        }

		/// <summary>
		/// Generates request message for Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="predicate">Filter</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

		/// <summary>
		/// Generates request message for Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="predicate">Filter</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(predicate, (Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>>)null, repositoryId, skipCount, topCount);
        }

		/// <summary>
		/// Generates request message for Http Get of all objects
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="predicate">Filter</param>
		/// <param name="orderbyExpression">Sorting</param>
		/// <param name="skipCount">Number of records to skip</param>
		/// <param name="topCount">Number of records to take</param>
		/// <returns>a collection T which satisfy the given query.</returns>
		public IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0)
        {
            return m_client.GetAllRequest(predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        #endregion

        #region Get method

        /// <summary>
        /// Http Get of object of type T.
        /// </summary>
        /// <param name="id">id of the item</param>
        /// <param name="repositoryId">id of the repository to be used.</param>
        /// <returns>object which matches the id</returns>
        public T Get(string repositoryId, Guid id, string authenticationToken = null)
        {
            return m_client.Get<T>(id.ToString(), repositoryId, authenticationToken);
        }

		/// <summary>
		/// Http Get of object of type T.
		/// </summary>
		/// <param name="id">id of the item</param>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <returns>object which matches the id</returns>
		public T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            return m_client.Get(id.ToString(), propertyAccessExpression, repositoryId, authenticationToken);
        }

		/// <summary>
		/// Http Get of object of type T.
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="predicate">Filter</param>
		/// <returns>first object which satisfies the predicate</returns>
		public T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            return m_client.Get(predicate, repositoryId, authenticationToken);
        }

		/// <summary>
		/// Http Get of object of type T.
		/// </summary>
		/// <param name="repositoryId">id of the repository to be used.</param>
		/// <param name="propertyAccessExpression">Restrict Property Access</param>
		/// <param name="predicate">Filter</param>
		/// <returns>first object which satisfies the predicate</returns>
		public T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null)
        {
            return m_client.Get(propertyAccessExpression, predicate, repositoryId, authenticationToken);
        }

		/// <summary>
		/// Generates Http GET requests to retrieve an object of type T.  Caller may specify which properties of
		/// the object to return using the given lambda expression.
		/// 
		/// To request all properties, don't specify a property access expression.
		/// </summary>
		public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression)
        {
            return m_client.GetRequest<T>(id.ToString(), propertyAccessExpression, repositoryId);
        }

		/// <summary>
		/// Generates Http GET requests to retrieve an object of type T.  Caller may specify which properties of
		/// the object to return using the given lambda expression.
		/// 
		/// To request all properties, don't specify a property access expression.
		/// </summary>
		public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id)
        {
            return m_client.GetRequest<T>(id.ToString(), (Expression<Func<T, object>>)null, repositoryId);
        }

		/// <summary>
		/// Generates an Http GET Request to retrieve the first object of type T which satisfies the given predicate.
		/// </summary>
		public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(predicate, repositoryId);
        }

		/// <summary>
		/// Generates an Http GET Request to retrieve an object of type T restricted to the given properties.
		/// </summary>
		public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression)
        {
            return m_client.GetRequest(propertyAccessExpression, (Expression<Func<T, bool>>)null, repositoryId);
        }

		/// <summary>
		/// Generates an Http GET Request to retrieve the first object of type T which satisfies the given predicate.
		/// </summary>
		public ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate)
        {
            return m_client.GetRequest(propertyAccessExpression, predicate, repositoryId);
        }

        #endregion

        #region Update method

        /// <summary>
        /// Http PUT of the given with replacing payload object with id.
        /// </summary>
        /// <param name="id">unique identifier of the object</param>
        /// <param name="input">payload that is replacing current object</param>
        /// <param name="repositoryId">id of the repository. </param>
        /// <param name="propertyAccessExpression">collection of properties to return in result.</param>
        /// <returns>updated object</returns>
        public virtual T Update(string repositoryId, Guid id, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            return m_client.Update(id.ToString(), input, propertyAccessExpression, repositoryId, authenticationToken);
        }

		/// <summary>
		/// Http PUT of the given with replacing payload object with id.
		/// </summary>
		/// <param name="input">payload that is replacing current object</param>
		/// <param name="repositoryId">id of the repository. </param>
		/// <param name="propertyAccessExpression">collection of properties to return in result.</param>
		/// <returns>updated object</returns>
		public virtual T Update(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null)
        {
            var id = input.Id;
            if (id == default(Guid))
            {
                throw new ArgumentException("input.Id not assigned", "input");
            }

            return m_client.Update(id.ToString(), input, propertyAccessExpression, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Http PUT of the given with mofication specified by the exprBuilder
        /// </summary>
        /// <param name="id">unique identifier of the object</param>
        /// <param name="repositoryId">containing repository</param>
        /// <param name="exprBuilder">tree builder which has details on mofification of the payload on given current object</param>
        /// <returns>updated object</returns>
        public virtual T Update(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, string authenticationToken = null)
        {
            return m_client.Update(id.ToString(), exprBuilder, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Generates request message for http PUT request
        /// </summary>
        /// <returns>request to Update the given object</returns>
        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression)
        {
            return m_client.UpdateRequest(id.ToString(), input, inExpression, outExpression, repositoryId);
        }

		/// <summary>
		/// Generates request message for http PUT request
		/// </summary>
		/// <returns>request to Update the given object</returns>
		public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression)
        {
            var id = input.Id;
            if (id == default(Guid))
            {
                throw new ArgumentException("input.Id not assigned", "input");
            }

            return m_client.UpdateRequest(id.ToString(), input, inExpression, outExpression, repositoryId);
        }

        /// <summary>
        /// Generates request message for http PUT request
        /// </summary>
        /// <returns>request to Update the given object</returns>
        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, Expression<Func<T, object>> outExpression)
        {
            return m_client.UpdateRequest(id.ToString(), exprBuilder, outExpression, repositoryId);
        }

        /// <summary>
        /// Generates request message for http PUT request
        /// </summary>
        /// <returns>request to Update the given object</returns>
        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression)
        {
            return m_client.UpdateRequest(id.ToString(), input, inExpression, repositoryId);
        }

		/// <summary>
		/// Generates request message for http PUT request
		/// </summary>
		/// <returns>request to Update the given object</returns>
		public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression)
        {
            var id = input.Id;
            if (id == default(Guid))
            {
                throw new ArgumentException("input.Id not assigned", "input");
            }

            return m_client.UpdateRequest(id.ToString(), input, inExpression, repositoryId);
        }

        /// <summary>
        /// Generates request message for http PUT request
        /// </summary>
        /// <returns>request to Update the given object</returns>
        public virtual ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder)
        {
            return m_client.UpdateRequest(id.ToString(), exprBuilder, repositoryId);
        }

        #endregion
    }
}
