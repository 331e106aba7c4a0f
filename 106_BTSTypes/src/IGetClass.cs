using BRIRIBEX.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;


namespace BTSTypes
{
    public interface IGetClass<T> where T : BtsEntity
    {
        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <param name="authenticationToken"></param>        
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <param name="authenticationToken"></param>
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <param name="authenticationToken"></param>
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>
        /// Generic Get All
        /// 
        /// This overload includes Property Access and Predicate for performance enhancement.
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <param name="predicate">The records to retrieve</param>
        /// <param name="skipCount">The number of records to skip over</param>
        /// <param name="topCount">The number of records to retrieve</param>
        /// <param name="authenticationToken">The confirmation that the user has RBAC rights for the data object</param>
        /// <returns>A collection of data objects</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>
        /// <param name="authenticationToken"></param>
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <param name="authenticationToken"></param>
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <param name="authenticationToken"></param>
        /// <returns>List of objects of type T.</returns>
        IEnumerable<T> GetAll(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0, string authenticationToken = null);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, uint skipCount = 0, uint topCount = 0);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>        
        /// <typeparam name="T">The type of the object to be retrieved.</typeparam>        
        /// <param name="propertyAccessExpression">Function of the property accessor.</param>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>                
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, uint skipCount = 0, uint topCount = 0);

        /// <summary>        
        /// Generic Get All Request.        
        /// </summary>        
        /// <param name="predicate">Function of the Predicate.</param>        
        /// <param name="orderbyExpression"></param>        
        /// <param name="skipCount">Skip count are the first N numbers of records that need to be skipped from the output.</param>        
        /// <param name="topCount">Top Count is the number of records that should be retrieved.Topcount 0 implies that there is no topCount limiter.</param>        
        /// <returns>List of objects of type T.</returns>
        IGetAllRequestMessage<T> GetAllRequest(string repositoryId, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount = 0, uint topCount = 0);

        /// <summary>
        /// Generic Get by Id
        /// </summary>
        /// <typeparam name="T">The type of the object to be retrieved</typeparam>
        /// <param name="id">The identifier of the data object to be retrieved</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object</returns>
        T Get(string repositoryId, Guid id, string authenticationToken = null);

        /// <summary>
        /// Generic Get by Id		
        /// 
        /// This overload includes Property Access for performance enhancement		
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <param name="id">The identifier of the data object to be retrieved</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object</returns>
        T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

        /// <summary>
        /// Generic Get by Predicate
        /// 
        /// This overload includes Predicate	
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="predicate">The records to retrieve</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object</returns>
        T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null);

        /// <summary>
        /// Generic Get by Predicate
        /// 
        /// This overload includes Property Access and Predicate for performance enhancement		
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <param name="predicate">The records to retrieve</param>
        /// <param name="authenticationToken">The indication that the user has RBAC rights for the data object</param>
        /// <returns>A data object</returns>
        T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null);

        /// <summary>
        /// Generic Get by Predicate
        /// 
        /// This overload includes Property Access and Id for performance enhancement
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <param name="id">The identifier of the data object to be retrieved</param>
        /// <returns>A data object request message</returns>
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression);

        /// <summary>
        /// Generic Get by Id
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="id">The identifier of the data object to be retrieved</param>
        /// <returns>A data object request message</returns>
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id);

        /// <summary>
        /// Generic Get by Predicate
        /// 
        /// This overload includes Predicate
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="predicate">The records to retrieve</param>
        /// <returns>A data object request message</returns>
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate);

        /// <summary>
        /// Generic Get by Property Accessor
        /// 
        /// This overload includes Property Access for performance enhancement		
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <returns>A data object request message</returns>
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression);

        /// <summary>
        /// Generic Get by Predicate
        /// 
        /// This overload includes Property Access and Predicate for performance enhancement
        /// </summary>
        /// <typeparam name="T">The type of the data object to be retrieved</typeparam>
        /// <param name="propertyAccessExpression">The properties to retrieve</param>
        /// <param name="predicate">The records to retrieve</param>
        /// <returns>A data object request message</returns>
        ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate);
    }
}
