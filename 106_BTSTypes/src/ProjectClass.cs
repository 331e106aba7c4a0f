/*
 * Gives typed access to Project instances through the inherited create, get and update operations,
 * and adds one query that runs GetAll against the fixed repository id "OrganizationWide" rather
 * than one the caller supplies.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// ProjectClass.
    /// </summary>
    public class ProjectClass : CreateGetUpdateClass<Project>, IProjectClass
    {
        public ProjectClass(Client client, string className) : base(client, className) { }

        /// <summary>
        /// Get all instances of Project meeting the given predicate.
        /// </summary>
        public IEnumerable<Project> GetAllOwned(
            Expression<Func<Project, Object>> propertyAccessExpression,
            Expression<Func<Project, bool>> predicate,
            Expression<Func<IEnumerable<Project>, IOrderedEnumerable<Project>>> orderbyExpression,
            uint skipCount = 0,
            uint topCount = 0,
            string? authenticationToken = null)
        {
            // The caller gives no repository id here; the projection, predicate, ordering, paging
            // counts and token are passed on unchanged, so skipCount and topCount reach GetAll as
            // 0 unless the caller sets them.
            return GetAll("OrganizationWide", propertyAccessExpression, predicate, orderbyExpression, skipCount, topCount, authenticationToken);
        }
    }
}
