using System;
using System.Linq.Expressions;

namespace BTSTypes.Utilities
{
    /// <summary>
    /// Composes property access expressions.
    /// </summary>
    internal static class ExpressionUtils
    {
        /// <summary>
        /// x => second(first(x)). With useTarget, the body of first takes the place of the parameter of second, so that
        /// the result is a plain member path (x => x.Target.Member) that the tree builders follow; else second is invoked.
        /// </summary>
        public static Expression<Func<TSource, object>> Combine<TSource, TTarget>(Expression<Func<TSource, TTarget>> first,
            Expression<Func<TTarget, object>> second, bool useTarget)
        {
            var body = useTarget
                ? new ReplaceParameter(second.Parameters[0], first.Body).Visit(second.Body)
                : Expression.Invoke(second, first.Body);
            return Expression.Lambda<Func<TSource, object>>(body, first.Parameters);
        }

        private sealed class ReplaceParameter : ExpressionVisitor
        {
            private readonly ParameterExpression m_parameter;
            private readonly Expression m_replacement;

            public ReplaceParameter(ParameterExpression parameter, Expression replacement)
            {
                m_parameter = parameter;
                m_replacement = replacement;
            }

            protected override Expression VisitParameter(ParameterExpression node) =>
                node == m_parameter ? m_replacement : base.VisitParameter(node);
        }
    }
}
