using System;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// Which attributes an attribute-sheet key stands for: the ordinary attributes of a document, or its document code alone.
    /// </summary>
    public enum DocumentCodeMarker
        {
        OrdinaryAttributes = 0,
        OnlyDocCodeMarker = 1,
        }

    /// <summary>
    /// How an environment attribute takes part in the document code (the CodeFieldType of its attribute record).
    /// </summary>
    public enum DocumentCodeFieldType
        {
        None = 0,
        CodePlaceholder = 1,
        }

    /// <summary>
    /// Adds the where criteria and selected properties that the provider's queries are built from.
    /// </summary>
    public static class ECQueryHelper
        {
        /// <summary>
        /// Adds the criteria to the query's where clause, all of them to be met.
        /// </summary>
        public static void WhereExpressions(ECQuery query, params WhereCriterion[] criteria)
            {
            foreach (WhereCriterion criterion in criteria)
                query.WhereClause.Add(criterion, LogicalOperator.AND);
            }

        /// <summary>
        /// Selects the named properties of the query's classes; a name that no class has (a system field, such as
        /// ECSYSTEM_KEY, that the mapper takes from the instance) selects nothing.
        /// </summary>
        public static void SelectProperties(ECQuery query, params string[] propertyNames)
            {
            SelectProperties(query, (IEnumerable<string>)propertyNames);
            }

        public static void SelectProperties(ECQuery query, IEnumerable<string> propertyNames)
            {
            foreach (string propertyName in propertyNames)
                foreach (SearchClass searchClass in query.SearchClasses)
                    if (null != searchClass.Class[propertyName])
                        {
                        QueryHelper.SelectProperty(query, propertyName);
                        break;
                        }
            }

        /// <summary>
        /// Adds to the criteria: related through the relationship class, in the direction given, to an instance of
        /// the related class that meets all the related criteria. Returns the criterion added.
        /// </summary>
        /// <summary>Instances related along an accessor path ("relationship:direction:class" steps joined by '.') to ones that meet the criteria.</summary>
        public static RelatedCriterion WhereRelatedAccessorExpressions(WhereCriteria criteria, IECSchema schema, string relatedAccessor, params WhereCriterion[] relatedCriteria)
            {
            return criteria.WhereRelatedAccessorExpressions(schema, relatedAccessor, relatedCriteria);
            }

        public static RelatedCriterion WhereRelatedExpressions(WhereCriteria criteria, IECSchema schema, string relationshipClassName,
            RelatedInstanceDirection direction, string relatedClassName, params WhereCriterion[] relatedCriteria)
            {
            return WhereRelatedExpressions(criteria, schema, null, relationshipClassName, direction, relatedClassName, relatedCriteria);
            }

        public static RelatedCriterion WhereRelatedExpressions(WhereCriteria criteria, IECSchema schema, object schemaContext, string relationshipClassName,
            RelatedInstanceDirection direction, string relatedClassName, params WhereCriterion[] relatedCriteria)
            {
            WhereCriteria related = new WhereCriteria();
            foreach (WhereCriterion criterion in relatedCriteria)
                related.Add(criterion, LogicalOperator.AND);
            RelatedCriterion relatedCriterion = new RelatedCriterion(
                new RelatedClassSpecifier(schema, schemaContext, relationshipClassName, direction, relatedClassName), related);
            criteria.Add(relatedCriterion, LogicalOperator.AND);
            return relatedCriterion;
            }
        }
    }
