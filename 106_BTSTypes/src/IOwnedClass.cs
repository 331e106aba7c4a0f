/*
 * Defines the generic delete and update contract that the attribute, template, templates set and
 * purpose response classes extend, restricted to BtsEntity types. Each operation has a direct form
 * with an optional token and a request form without one.
 */
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>Implements functions of object classes which can be deleted, and whose properties can be updated.</summary>
    public interface IOwnedClass<T> where T : BtsEntity
    {
        void Delete(string repositoryId, Guid id, string authenticationToken = null);

        IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

        /// <summary>
        /// Update receives a whole input object plus an expression such as x =&gt; x.Value. As an
        /// expression tree, that expression can be read for the members it names rather than run.
        /// </summary>
        void Update(string repositoryId,
            Guid id,
            T input,
            Expression<Func<T, object>> propertyAccessExpression,
            string authenticationToken = null);

        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId,
            Guid id, T input,
            Expression<Func<T, object>> inExpression);

        /// <summary>
        /// This is the only overload taking two expressions, with outExpression beside
        /// inExpression.
        /// </summary>
        ISingleItemRequestMessage<T> UpdateRequest(string repositoryId,
            Guid id,
            T input,
            Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression);
    }
}
