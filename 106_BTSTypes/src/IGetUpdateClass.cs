using BRIRIBEX.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IGetUpdateClass<T> where T : BtsEntity
    {
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0);
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0);
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0);
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);

        T Get(string repositoryId, Guid id, string authenticationToken = null);
        T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);
        T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null);
        T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null);

        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression);
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id);
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate);
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression);
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate);

        /// <summary>
        /// Generic Update
        /// </summary>
        /// <typeparam name="T">The type of the data object to be updated</typeparam>
        /// <param name="id">The identifier of the data object to be updated</param>
        /// <param name="input">A data object with the updated fields and values</param>
        /// <param name="propertyAccessExpression">A limiter on which fields are being updated</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object of type T, with the updated fields and values</returns>
        T Update(string repositoryId, Guid id, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

        /// <summary>
        /// Generic Update
        /// 
        /// Overloaded method with a different input
        /// </summary>
        /// <typeparam name="T">The type of the data object to be updated</typeparam>
        /// <param name="id">The identifier of the data object to be updated</param>
        /// <param name="input">A data object with the updated fields and values</param>
        /// <param name="propertyAccessExpression">A limiter on which fields are being updated</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object of type T, with the updated fields and values</returns>
        T Update(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

        /// <summary>
        /// Generic Update
        /// 
        /// Overloaded method with a different input, utilizing the expression builder
        /// </summary>
        /// <typeparam name="T">The type of the data object to be updated</typeparam>
        /// <param name="id">The identifier of the data object to be updated</param>
        /// <param name="exprBuilder">An expression builder for the data object</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object of type T, with the updated fields and values</returns>
        T Update(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, string authenticationToken = null);

        /// <summary>
        /// Generic Update
        /// </summary>
        /// <typeparam name="T">The type of the data object to be updated</typeparam>
        /// <param name="id">The identifier of the data object to be updated</param>
        /// <param name="input">A data object with the updated fields and values</param>
        /// <param name="inExpression">A limiter on which fields need to be passed in</param>
        /// <param name="outExpression">A limiter on which fields need to be retrieved</param>
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);

        /// <summary>        
        /// Generic Update        
        /// 
        /// Overloaded method with a different input        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be updated</typeparam>        
        /// <param name="input">A data object with the updated fields and values</param>        
        /// <param name="inExpression">A limiter on which fields need to be passed in</param>        
        /// <param name="outExpression">A limiter on which fields need to be retrieved</param>        
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);

        /// <summary>        
        /// Generic Update        
        /// 
        /// Overloaded method with a different input, utilizing the expression builder        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be updated</typeparam>        
        /// <param name="id">The identifier of the data object to be updated</param>        
        /// <param name="exprBuilder">An expression builder for the data object</param>        
        /// <param name="outExpression">A limiter on which fields need to be retrieved</param>        
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, Expression<Func<T, object>> outExpression);

        /// <summary>
        /// Generic Update
        /// 
        /// Overloaded method with a different input        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be updated</typeparam>        
        /// <param name="id">The identifier of the data object to be updated</param>        
        /// <param name="input">A data object with the updated fields and values</param>        
        /// <param name="inExpression">A limiter on which fields need to be passed in</param>        
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, Expression<Func<T, object>> inExpression);

        /// <summary>        
        /// Generic Update        
        ///         
        /// Overloaded method with a different input        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be updated</typeparam>        
        /// <param name="input">A data object with the updated fields and values</param>        
        /// <param name="inExpression">A limiter on which fields need to be passed in</param>        
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, Expression<Func<T, object>> inExpression);

        /// <summary>        
        /// Generic Update        
        /// 
        /// Overloaded method with a different input, utilizing the expression builder        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be updated</typeparam>        
        /// <param name="id">The identifier of the data object to be updated</param>        
        /// <param name="exprBuilder">An expression builder for the data object</param>        
        /// <returns>A message of type ISingleItemRequestMessage to log for potential revert</returns>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder);
    }
}
