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
    public enum RelationalOperator
    {
        EQ, NE, LT, LE, GT, GE, LIKE, IN, ISNULL, ISNOTNULL, MatchesSimpleExpression, MatchesSearchPhrase,
        Equal = EQ, Equals = EQ, OP_EQ = EQ,
    }

    public enum LogicalOperator { AND, OR, Or = OR, And = AND, LOGICAL_AND = AND, LOGICAL_OR = OR }

    /// <summary>A relationship class, its direction and the class at its other end, as a query names them.</summary>
    public class QueryRelatedClassSpecifier
    {
        public QueryRelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
        {
            m_relationshipClass = relationshipClass;
            Direction = direction;
            m_relatedClass = relatedClass;
        }

        private readonly IECRelationshipClass m_relationshipClass;
        private readonly IECClass m_relatedClass;

        public virtual IECRelationshipClass RelationshipClass => m_relationshipClass;
        public RelatedInstanceDirection Direction { get; }
        public RelatedInstanceDirection RelatedDirection => Direction;
        public virtual IECClass RelatedClass => m_relatedClass;
        public bool IsRelatedPolyMorphic { get; set; } = true;
        public bool IsRelationshipPolyMorphic { get; set; } = true;
    }

    /// <summary>The instances related through a relationship that a query selects with the instances found.</summary>
    public class RelatedInstanceSelectCriteria : SelectCriteria
    {
        public RelatedInstanceSelectCriteria(RelatedClassSpecifier relatedClassSpecifier, bool selectAllProperties)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
            SelectAllProperties = selectAllProperties;
        }

        public RelatedClassSpecifier RelatedClassSpecifier { get; }
        public SelectCriteria RelationshipInstanceSelectClause { get; set; }
    }

    /// <summary>A relationship class and the class at its other end.</summary>
    public class RelatedClassSpecifier : QueryRelatedClassSpecifier
    {
        public RelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            : base(relationshipClass, direction, relatedClass)
        {
            Schema = relationshipClass?.Schema;
            RelationshipClassName = relationshipClass?.Name;
            RelatedClassName = relatedClass?.Name;
        }

        public RelatedClassSpecifier(IECSchema schema, object schemaContext, string relationshipClassName,
            RelatedInstanceDirection direction = RelatedInstanceDirection.Forward, string relatedClassName = null)
            : base(null, direction, null)
        {
            Schema = schema;
            RelationshipClassName = relationshipClassName;
            RelatedClassName = relatedClassName;
        }

        public IECSchema Schema { get; }
        public string RelationshipClassName { get; }
        public string RelatedClassName { get; }
        public override IECRelationshipClass RelationshipClass => base.RelationshipClass ?? Schema?[RelationshipClassName] as IECRelationshipClass;
        public override IECClass RelatedClass => base.RelatedClass ?? (RelatedClassName == null ? null : Schema?[RelatedClassName]);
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
        public ECKeyExpression(ECKey[] keys)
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

    /// <summary>What a query selects.</summary>
    public class SelectCriteria
    {
        public bool SelectAllProperties { get; set; }
        public List<IECProperty> SelectedProperties { get; } = new List<IECProperty>();
        public List<RelatedClassSpecifier> SelectedRelatedClasses { get; } = new List<RelatedClassSpecifier>();
        public List<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get; } = new List<RelatedInstanceSelectCriteria>();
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
            query.SelectClause.SelectedRelatedClasses.Add(new RelatedClassSpecifier(schema, null, relationshipClassName, direction, relatedClassName));
        }

        public static void WherePropertyExpressions(ECQuery query, string propertyName, RelationalOperator op, object value)
        {
            query.WhereClause.Add(new Expression(op, propertyName, value));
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
