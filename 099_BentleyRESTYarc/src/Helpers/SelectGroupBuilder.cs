/*
 * Collects which properties of one entity type a query should return and renders them as a WSG
 * $select fragment. The fragment is either bare, for the queried type, or prefixed with a
 * relationship path when the type is reached through a relationship. Select calls accumulate
 * properties in order, and SelectAll overrides them with a wildcard. Build picks the rendering.
 * The entity name used in prefixes comes from TypeRegistry, so constructing the builder already
 * requires the type to carry a WsgSchema attribute.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Exceptions;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.REST.Yarc.Helpers
{
    public class SelectGroupBuilder<TEntityType> : ISelectGroup<TEntityType> where TEntityType : IWsgRepositoryEntity
    {
        private readonly List<PropertyInfo> _selects;
        private bool _doSelectAll;

        internal IReadOnlyList<PropertyInfo> SelectProperties
        {
            get { return _selects; }
        }

        internal string ParentTypeName { get; }

        public SelectGroupBuilder()
        {
            _selects = new List<PropertyInfo>();
            _doSelectAll = false;

            ParentTypeName = TypeRegistry.Instance.GetEntityName(typeof(TEntityType));
        }

        public ISelectGroup<TEntityType> Select<TPropertyType>(Expression<Func<TEntityType, TPropertyType>> selectExpression)
        {
            // Only a plain member access works here: a body such as x => x.A + 1 is not a
            // MemberExpression, and the cast throws InvalidCastException.
            var propName = ((MemberExpression)selectExpression.Body).Member.Name;

            if (propName == nameof(IWsgRepositoryEntity.ClassName) || propName == nameof(IWsgRepositoryEntity.SchemaName))
            {
                throw new WsgSelectBuilderException("Cannot perform the select option with the following: " + propName);
            }

            var prop = typeof(TEntityType).GetProperty(propName);

            // Collection properties of repository entities are rejected because they name related
            // instances rather than properties of this class.
            if (TypeRegistry.Instance.GetRelationshipProperties(typeof(TEntityType)).Contains(prop))
            {
                throw new WsgSelectBuilderException("Cannot perform the select option on related entities.");
            }

            _selects.Add(prop);
            return this;
        }

        internal SelectGroupBuilder<TEntityType> SelectAll()
        {
            // Once set, the wildcard wins over any properties already added through Select.
            _doSelectAll = true;
            return this;
        }

        public string Build(WsgRelationshipAttribute relationship = null)
        {
            if (relationship != null)
            {
                return GenerateSelectGroupOData(relationship);
            }

            return GenerateSelectGroupOData();
        }

        private string GenerateSelectGroupOData()
        {
            if (_doSelectAll)
            {
                return "*";
            }

            var set = string.Empty;
            foreach (var item in SelectProperties)
            {
                // InstanceId maps to the WSG $id token; for example, selecting InstanceId then
                // Name yields "$id,Name" once the trailing comma is trimmed.
                set += (item.Name == nameof(IWsgRepositoryEntity.InstanceId)) ? "$id," : item.Name + ",";
            }

            return set.Trim(',');
        }

        private string GenerateSelectGroupOData(WsgRelationshipAttribute relationship)
        {
            var set = string.Empty;
            var direction = ((relationship.RelationshipDirection == WsgRelationshipAttribute.Direction.Forward) ? "forward" : "backward");

            if (_doSelectAll)
            {
                // With relationship class R, forward direction and entity name E, this returns
                // "R-forward-E.*".
                return 
                    relationship.RelationshipClass + "-" + direction 
                    + "-" + ParentTypeName + ".*";
            }
            
            foreach (var item in SelectProperties)
            {
                if (item.Name == nameof(IWsgRepositoryEntity.InstanceId))
                {
                    set += relationship.RelationshipClass + "-" + direction + "-" + ParentTypeName + ".$id,";
                    continue;
                }
                // Every property gets the same path prefix, so selecting InstanceId then Name
                // gives "R-forward-E.$id,R-forward-E.Name".
                set += relationship.RelationshipClass + "-" + direction + "-" + ParentTypeName + "." + item.Name + ",";
            }

            return set.Trim(',');
        }
    }
}
