/*
 * Extends project create, get and update with GetAllOwned, a filtered, ordered and paged query.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectClass : ICreateGetUpdateClass<Project>
    {
        /// <summary>
        /// Selection, filter and ordering arrive as expression trees. skipCount and topCount are
        /// unsigned, so negative values cannot be passed, and both default to 0.
        /// </summary>
        IEnumerable<Project> GetAllOwned(Expression<Func<Project, object>> propertyAccessExpression,
            Expression<Func<Project, bool>> predicate,
            Expression<Func<IEnumerable<Project>, IOrderedEnumerable<Project>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string authenticationToken = null);
    }
}
