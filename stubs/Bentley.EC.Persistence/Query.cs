// Stand-in for the query model of the maker's Bentley.EC.Persistence library (not served): an ECQuery names the
// classes searched, the properties selected, the where criteria and the order; QueryHelper builds them.
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;

namespace Bentley.EC.Persistence.Query
{
    /// <summary>
    /// Builds query objects in memory: QueryHelper and ECQuery look class and property names up in
    /// a schema or in the searched classes and add what they find to the query's select clause,
    /// related-instance lists and where clause. WhereCriteria keeps each criterion and the logical
    /// operator before it in two parallel lists, so one index names both. Condition arrays are read
    /// as property, operator, value triples, with LogicalOperator items between them. Related paths
    /// are "relationship:direction:class" steps joined by '.', nested from the last step outward so
    /// that each RelatedCriterion wraps the criteria of the step after it.
    /// </summary>
    public enum RelationalOperator
    {
        EQ, NE, LT, LE, GT, GE, LIKE, IN, ISNULL, ISNOTNULL, MatchesSimpleExpression, MatchesSearchPhrase,
        Equal = EQ, Equals = EQ, OP_EQ = EQ,
    }

    public enum LogicalOperator { AND, OR, Or = OR, And = AND, LOGICAL_AND = AND, LOGICAL_OR = OR }

    /// <summary>
    /// A relationship class, its direction and the class at its other end, as the query model of another version names
    /// them: it converts to and from RelatedClassSpecifier.
    /// </summary>
    public class QueryRelatedClassSpecifier
    {
        /// <summary>The relationship and related class named in a schema.</summary>
        public QueryRelatedClassSpecifier(IECSchema schema, object schemaContext, string relationshipClassName, RelatedInstanceDirection direction, string relatedClassName)
            : this(schema?[relationshipClassName] as IECRelationshipClass, direction, null == relatedClassName ? null : schema?[relatedClassName])
        {
        }

        public QueryRelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
        {
            RelationshipClass = relationshipClass;
            RelatedDirection = direction;
            RelatedClass = relatedClass;
        }

        public IECRelationshipClass RelationshipClass { get; }
        public RelatedInstanceDirection RelatedDirection { get; }
        public IECClass RelatedClass { get; }
        public bool IsRelatedPolyMorphic { get; set; } = true;
        public bool IsRelationshipPolyMorphic { get; set; } = true;

        public static implicit operator RelatedClassSpecifier(QueryRelatedClassSpecifier specifier) =>
            null == specifier ? null : new RelatedClassSpecifier(specifier.RelationshipClass, specifier.RelatedDirection, specifier.RelatedClass)
            { IsRelatedPolyMorphic = specifier.IsRelatedPolyMorphic, IsRelationshipPolyMorphic = specifier.IsRelationshipPolyMorphic };

        public static implicit operator QueryRelatedClassSpecifier(RelatedClassSpecifier specifier) =>
            null == specifier ? null : new QueryRelatedClassSpecifier(specifier.RelationshipClass, specifier.RelatedDirection, specifier.RelatedClass)
            { IsRelatedPolyMorphic = specifier.IsRelatedPolyMorphic, IsRelationshipPolyMorphic = specifier.IsRelationshipPolyMorphic };
    }

    /// <summary>The instances related through a relationship that a query selects with the instances found.</summary>
    public class RelatedInstanceSelectCriteria : SelectCriteria
    {
        public RelatedInstanceSelectCriteria(RelatedClassSpecifier relatedClassSpecifier, bool selectAllProperties)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
            SelectAllProperties = selectAllProperties;
        }

        /// <summary>The related instances with the properties given.</summary>
        public RelatedInstanceSelectCriteria(RelatedClassSpecifier relatedClassSpecifier, IEnumerable<IECProperty> properties)
            : this(relatedClassSpecifier, false)
        {
            SelectedProperties.AddRange(properties);
        }

        public RelatedClassSpecifier RelatedClassSpecifier { get; }
        public SelectCriteria RelationshipInstanceSelectClause { get; set; }
    }

    /// <summary>A relationship class and the class at its other end.</summary>
    public class RelatedClassSpecifier
    {
        private readonly IECRelationshipClass m_relationshipClass;
        private readonly IECClass m_relatedClass;

        public RelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
        {
            m_relationshipClass = relationshipClass;
            m_relatedClass = relatedClass;
            Direction = direction;
            Schema = relationshipClass?.Schema;
            RelationshipClassName = relationshipClass?.Name;
            RelatedClassName = relatedClass?.Name;
        }

        public RelatedClassSpecifier(IECSchema schema, object schemaContext, string relationshipClassName,
            RelatedInstanceDirection direction = RelatedInstanceDirection.Forward, string relatedClassName = null)
        {
            Direction = direction;
            Schema = schema;
            RelationshipClassName = relationshipClassName;
            RelatedClassName = relatedClassName;
        }

        public IECSchema Schema { get; }
        public string RelationshipClassName { get; }
        public string RelatedClassName { get; }
        /// <summary>A step of a related property accessor: "relationship:direction:class" (direction 0 forward, 1 backward).</summary>
        public static string FormatString(string relationshipClassName, RelatedInstanceDirection direction, string relatedClassName)
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}:{1}:{2}", relationshipClassName, (int)direction, relatedClassName);
        }

        public RelatedInstanceDirection Direction { get; }
        public RelatedInstanceDirection RelatedDirection => Direction;
        public bool IsRelatedPolyMorphic { get; set; } = true;
        public bool IsRelationshipPolyMorphic { get; set; } = true;
        public IECRelationshipClass RelationshipClass => m_relationshipClass ?? Schema?[RelationshipClassName] as IECRelationshipClass;
        public IECClass RelatedClass => m_relatedClass ?? (RelatedClassName == null ? null : Schema?[RelatedClassName]);
    }

    /// <summary>A class searched by a query.</summary>
    public class SearchClass
    {
        public SearchClass(IECClass ecClass, bool isPolymorphic = true)
        {
            Class = ecClass;
            IsPolymorphic = isPolymorphic;
        }

        public IECClass Class { get; }
        public string ClassName => Class?.Name;
        public bool IsPolymorphic { get; set; }
    }

    /// <summary>One condition of a where clause.</summary>
    public abstract class WhereCriterion
    {
    }

    /// <summary>A condition on the instances themselves.</summary>
    public abstract class ExpressionBase : WhereCriterion
    {
    }

    /// <summary>The instance is one of the keys given.</summary>
    public class ECKeyExpression : Expression
    {
        public ECKeyExpression(params ECKey[] keys)
            : base(RelationalOperator.IN, "ECInstanceId", Array.ConvertAll(keys ?? new ECKey[0], k => k.InstanceId))
        {
            Keys = keys ?? new ECKey[0];
        }

        public ECKey[] Keys { get; }
        public ECKey[] ECKeySet => Keys;
    }

    /// <summary>The instance id is one of the ids given.</summary>
    public class ECInstanceIdExpression : Expression
    {
        public ECInstanceIdExpression(params string[] instanceIds)
            : base(RelationalOperator.IN, "ECInstanceId", instanceIds ?? new string[0])
        {
            InstanceIds = instanceIds ?? new string[0];
        }

        public string[] InstanceIds { get; }
        public string[] InstanceIdSet => InstanceIds;
    }

    /// <summary>A property compared with a value.</summary>
    public class Expression : ExpressionBase
    {
        /// <summary>The property is one of the values given.</summary>
        public Expression(string propertyName, string[] values)
            : this(RelationalOperator.IN, propertyName, values)
        {
        }

        public Expression(RelationalOperator op, string propertyName, object value)
        {
            Operator = op;
            PropertyName = propertyName;
            Value = value;
        }

        public RelationalOperator Operator { get; }
        public string PropertyName { get; }
        public object Value { get; }
        /// <summary>The left side: the property's name.</summary>
        public object LeftSide => PropertyName;
        public string LeftSideString => PropertyName;
        /// <summary>The right side: the value compared with.</summary>
        public object RightSide => Value;
        public string RightSideString => Value == null ? null : Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture);
    }

    /// <summary>Instances related through a relationship to instances that meet the criteria.</summary>
    public class RelatedCriterion : WhereCriterion
    {
        public RelatedCriterion(RelatedClassSpecifier related, WhereCriteria criteria)
        {
            Related = related;
            Criteria = criteria;
        }

        public RelatedClassSpecifier Related { get; }
        public RelatedClassSpecifier RelatedClassSpecifier => Related;
        public WhereCriteria Criteria { get; }
        public WhereCriteria RelatedWhereCriteria => Criteria;
    }

    /// <summary>Criteria joined by logical operators.</summary>
    public class WhereCriteria : WhereCriterion, IEnumerable<WhereCriterion>
    {
        private readonly List<WhereCriterion> m_criteria = new List<WhereCriterion>();
        private readonly List<LogicalOperator> m_operators = new List<LogicalOperator>();

        public int Count => m_criteria.Count;
        public WhereCriterion this[int index] => m_criteria[index];

        public void Add(WhereCriterion criterion)
        {
            Add(criterion, LogicalOperator.AND);
        }

        public void Add(WhereCriterion criterion, LogicalOperator logicalOperatorBefore)
        {
            m_criteria.Add(criterion);
            m_operators.Add(logicalOperatorBefore);
        }

        public LogicalOperator GetLogicalOperatorBefore(int index) => m_operators[index];

        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();
        public IExtendedParameters ExtendedData => m_extendedData;
        public IExtendedParameters ExtendedDataValueSetter => m_extendedData;

        /// <summary>
        /// Instances related along an accessor path ("relationship:direction:class" steps joined by '.') to ones that
        /// meet the criteria: a related criterion per step, the criteria at the last.
        /// </summary>
        public RelatedCriterion WhereRelatedAccessorExpressions(IECSchema schema, string relatedAccessor, params WhereCriterion[] criteria)
        {
            string[] steps = relatedAccessor.Split('.');
            WhereCriteria innermost = new WhereCriteria();
            foreach (WhereCriterion criterion in criteria)
                innermost.Add(criterion);
            WhereCriteria current = innermost;
            RelatedCriterion related = null;
            for (int i = steps.Length - 1; i >= 0; i--)
            {
                string[] step = steps[i].Split(':');
                related = new RelatedCriterion(new RelatedClassSpecifier(schema, null, step[0], (RelatedInstanceDirection)int.Parse(step[1], System.Globalization.CultureInfo.InvariantCulture), step[2]), current);
                if (i > 0)
                {
                    current = new WhereCriteria();
                    current.Add(related);
                }
            }
            Add(related);
            return related;
        }

        public void SetLogicalOperatorBefore(int index, LogicalOperator logicalOperator)
        {
            m_operators[index] = logicalOperator;
        }

        /// <summary>Sets the operator between criterion index and the next one.</summary>
        public void SetLogicalOperatorAfter(int index, LogicalOperator logicalOperator)
        {
            if (index + 1 < m_operators.Count)
                m_operators[index + 1] = logicalOperator;
        }

        public IEnumerator<WhereCriterion> GetEnumerator() => m_criteria.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>What a query selects: properties only, no related instances.</summary>
    public class PropertyOnlySelectCriteria : SelectCriteria
    {
    }

    /// <summary>What a query selects.</summary>
    public class SelectCriteria
    {
        public bool SelectAllProperties { get; set; }
        public List<IECProperty> SelectedProperties { get; } = new List<IECProperty>();
        public List<RelatedClassSpecifier> SelectedRelatedClasses { get; } = new List<RelatedClassSpecifier>();
        public List<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get; set; } = new List<RelatedInstanceSelectCriteria>();
    }

    public class OrderByItem
    {
        public OrderByItem(string propertyName, bool ascending = true)
        {
            PropertyName = propertyName;
            Ascending = ascending;
        }

        public string PropertyName { get; }
        public bool Ascending { get; }
        /// <summary>The property accessor sorted by, and its order.</summary>
        public string PropertyAccessor => PropertyName;
        public bool SortAscending => Ascending;
    }

    public class OrderByCollection : List<OrderByItem>
    {
        public void Add(string propertyName, bool ascending) => Add(new OrderByItem(propertyName, ascending));
        public void Insert(int index, string propertyName, bool ascending) => Insert(index, new OrderByItem(propertyName, ascending));
    }

    public class ECQuery
    {
        private readonly ExtendedParameters m_extendedData = new ExtendedParameters();

        public ECQuery(params IECClass[] searchClasses)
        {
            foreach (IECClass searchClass in searchClasses)
                SearchClasses.Add(new SearchClass(searchClass));
        }

        public List<SearchClass> SearchClasses { get; } = new List<SearchClass>();
        public SelectCriteria SelectClause { get; } = new SelectCriteria();
        public WhereCriteria WhereClause { get; set; } = new WhereCriteria();
        public OrderByCollection OrderBy { get; } = new OrderByCollection();
        /// <summary>The most instances the query returns (0: no limit).</summary>
        public int MaxResults { get; set; }

        /// <summary>The classes searched.</summary>
        public IEnumerable<IECClass> Classes
        {
            get
            {
                foreach (SearchClass searchClass in SearchClasses)
                    yield return searchClass.Class;
            }
        }

        /// <summary>Selects the searched classes' properties of these names.</summary>
        public void SelectProperties(params string[] propertyNames)
        {
            foreach (string name in propertyNames)
                QueryHelper.SelectProperty(this, name);
        }

        /// <summary>Adds criteria to the where clause (joined by AND).</summary>
        public void WhereExpressions(params WhereCriterion[] criteria)
        {
            foreach (WhereCriterion criterion in criteria)
                WhereClause.Add(criterion);
        }

        /// <summary>Selects instances related through a relationship (or a path of "relationship:direction:class" steps) with their properties.</summary>
        public void SelectRelatedProperties(string relationshipClassName, RelatedInstanceDirection direction, string relatedClassName, string[] propertyNames)
        {
            QueryHelper.SelectRelatedProperties(this, relationshipClassName, direction, relatedClassName, propertyNames);
        }

        public void SelectRelatedProperties(string relatedAccessor, string[] propertyNames)
        {
            string[] step = relatedAccessor.Split('.')[0].Split(':');
            QueryHelper.SelectRelatedProperties(this, step[0], (RelatedInstanceDirection)int.Parse(step[1], System.Globalization.CultureInfo.InvariantCulture), step[2], propertyNames);
        }
        public IExtendedParameters ExtendedData => m_extendedData;
        public IExtendedParameters ExtendedDataValueSetter => m_extendedData;
    }

    /// <summary>Builds queries.</summary>
    public static class QueryHelper
    {
        /// <summary>Replaces "select all" by the properties of the searched classes.</summary>
        public static void ExpandSelectAllCriteria(ECQuery query, bool includeInherited, bool clearSelectAll)
        {
            foreach (SearchClass searchClass in query.SearchClasses)
            {
                foreach (IECProperty property in searchClass.Class)
                {
                    if (!query.SelectClause.SelectedProperties.Contains(property))
                        query.SelectClause.SelectedProperties.Add(property);
                }
            }
            if (clearSelectAll)
                query.SelectClause.SelectAllProperties = false;
        }

        public static ECQuery CreateQuery(IECSchema schema, params string[] classNames)
        {
            return CreateQuery(schema, null, classNames);
        }

        public static ECQuery CreateQuery(IECSchema schema, object schemaContext, params string[] classNames)
        {
            ECQuery query = new ECQuery();
            foreach (string className in classNames)
            {
                IECClass ecClass = schema[className];
                if (ecClass == null)
                    throw new ArgumentException(string.Format("Class {0} is not in schema {1}", className, schema.Name));
                query.SearchClasses.Add(new SearchClass(ecClass));
            }
            return query;
        }

        /// <summary>Selects properties by name (a schema context may come first).</summary>
        public static void SelectProperties(ECQuery query, params object[] propertyNames)
        {
            foreach (object name in propertyNames)
            {
                if (name is string)
                    SelectProperty(query, (string)name);
                else if (name is IEnumerable<string>)
                    foreach (string each in (IEnumerable<string>)name)
                        SelectProperty(query, each);
            }
        }

        /// <summary>Selects the property of that name of the first searched class that has it.</summary>
        public static void SelectProperty(ECQuery query, string propertyName)
        {
            foreach (SearchClass searchClass in query.SearchClasses)
            {
                IECProperty property = searchClass.Class[propertyName];
                if (property != null)
                {
                    if (!query.SelectClause.SelectedProperties.Contains(property))
                        query.SelectClause.SelectedProperties.Add(property);
                    return;
                }
            }
            throw new ArgumentException(string.Format("No searched class has a property {0}", propertyName));
        }

        public static void SelectRelatedProperties(ECQuery query, string relationshipClassName, RelatedInstanceDirection direction,
            string relatedClassName, params string[] propertyNames)
        {
            IECSchema schema = query.SearchClasses.Count > 0 ? query.SearchClasses[0].Class.Schema : null;
            SelectRelatedProperties(query, schema, relationshipClassName, direction, relatedClassName, propertyNames);
        }

        /// <summary>Selects the instances related through a relationship of the schema, with the properties named.</summary>
        public static void SelectRelatedProperties(ECQuery query, IECSchema schema, string relationshipClassName, RelatedInstanceDirection direction,
            string relatedClassName, params string[] propertyNames)
        {
            RelatedClassSpecifier related = new RelatedClassSpecifier(schema, null, relationshipClassName, direction, relatedClassName);
            query.SelectClause.SelectedRelatedClasses.Add(related);
            if (null == related.RelationshipClass || null == related.RelatedClass)
                return;
            RelatedInstanceSelectCriteria select = new RelatedInstanceSelectCriteria(related, 0 == (propertyNames ?? new string[0]).Length);
            foreach (string name in propertyNames ?? new string[0])
            {
                IECProperty property = related.RelatedClass[name];
                if (null != property)
                    select.SelectedProperties.Add(property);
            }
            query.SelectClause.SelectedRelatedInstances.Add(select);
        }

        /// <summary>Instances related along an accessor path to ones whose properties meet the (property, operator, value) conditions.</summary>
        public static void WhereRelatedAccessorPropertyExpressions(ECQuery query, IECSchema schema, string relatedAccessor, object[] conditions)
        {
            WhereCriteria related = new WhereCriteria();
            LogicalOperator logicalOperator = LogicalOperator.AND;
            List<WhereCriterion> expressions = new List<WhereCriterion>();
            for (int i = 0; i < conditions.Length; i++)
            {
                if (conditions[i] is LogicalOperator)
                    continue;
                expressions.Add(new Expression((RelationalOperator)conditions[i + 1], (string)conditions[i], conditions[i + 2]));
                i += 2;
            }
            query.WhereClause.WhereRelatedAccessorExpressions(schema, relatedAccessor, expressions.ToArray());
        }

        public static void WherePropertyExpressions(ECQuery query, string propertyName, RelationalOperator op, object value)
        {
            query.WhereClause.Add(new Expression(op, propertyName, value));
        }

        /// <summary>Adds (property, operator, value) conditions, a logical operator between two of them.</summary>
        public static void WherePropertyExpressions(ECQuery query, params object[] conditions)
        {
            LogicalOperator logicalOperator = LogicalOperator.AND;
            for (int i = 0; i < conditions.Length; i++)
            {
                if (conditions[i] is LogicalOperator)
                {
                    logicalOperator = (LogicalOperator)conditions[i];
                    continue;
                }
                query.WhereClause.Add(new Expression((RelationalOperator)conditions[i + 1], (string)conditions[i], conditions[i + 2]), logicalOperator);
                i += 2;
            }
        }

        /// <summary>Selects the instances that a related accessor ("relationship:direction:class") reaches, with the properties named.</summary>
        public static void SelectRelatedProperties(ECQuery query, object schemaContext, string relatedAccessor, string[] propertyNames)
        {
            query.SelectRelatedProperties(relatedAccessor, propertyNames);
        }

        public static void WherePropertyExpressions(ECQuery query, WhereCriterion[] expressions)
        {
            WherePropertyExpressions(query, (IEnumerable<WhereCriterion>)expressions);
        }

        public static void WherePropertyExpressions(ECQuery query, IEnumerable<WhereCriterion> expressions)
        {
            foreach (WhereCriterion expression in expressions)
                query.WhereClause.Add(expression);
        }

        /// <summary>
        /// Instances related to one whose properties meet the conditions: (property, operator, value) triples,
        /// a logical operator between two of them.
        /// </summary>
        public static void WhereRelatedPropertyExpressions(ECQuery query, IECSchema schema, object schemaContext, string relationshipClassName,
            RelatedInstanceDirection direction, string relatedClassName, params object[] conditions)
        {
            WhereCriteria related = new WhereCriteria();
            LogicalOperator logicalOperator = LogicalOperator.AND;
            for (int i = 0; i < conditions.Length; i++)
            {
                if (conditions[i] is LogicalOperator)
                {
                    logicalOperator = (LogicalOperator)conditions[i];
                    continue;
                }
                related.Add(new Expression((RelationalOperator)conditions[i + 1], (string)conditions[i], conditions[i + 2]), logicalOperator);
                i += 2;
            }
            query.WhereClause.Add(new RelatedCriterion(new RelatedClassSpecifier(schema, schemaContext, relationshipClassName, direction, relatedClassName), related));
        }
    }
}

namespace Bentley.EC.Persistence.Query.Handlers
{
    /// <summary>A handler that answers a query for the instances of one class (plug-ins implement it).</summary>
    public interface IQueryRequestHandler
    {
    }
}
