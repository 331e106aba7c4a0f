using BRIRIBEX.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IGetDeleteClass<T> where T : BtsEntity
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
        /// Generic Delete
        /// </summary>
        /// <typeparam name="T">The type of the data object to be deleted</typeparam>
        /// <param name="id">The identifier of the data object to be deleted</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        void Delete(string repositoryId, Guid id, string authenticationToken = null);

        /// <summary>
        /// Generic Delete
        /// </summary>
        /// <typeparam name="T">The type of the data object to be deleted</typeparam>
        /// <param name="input">The data object to be deleted</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        void Delete(string repositoryId, T input, string authenticationToken = null);

        /// <summary>
        /// Generic Delete
        /// 
        /// Returns a Delete Request
        /// </summary>
        /// <typeparam name="T">The type of the data object to be deleted</typeparam>
        /// <param name="id">The identifier of the data object to be deleted</param>
        /// <returns>A message of type IDeleteRequestMessage to log for potential revert</returns>
        IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

        /// <summary>        
        /// Generic Delete        
        ///         
        /// Returns a Delete Request        
        /// </summary>        
        /// <typeparam name="T">The type of the data object to be deleted</typeparam>        
        /// <param name="input">The data object to be deleted</param>        
        /// <returns>A message of type IDeleteRequestMessage to log for potential revert</returns>
        IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input);
    }
}
