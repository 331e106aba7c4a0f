/*
 * Translates a LINQ expression tree, such as a lambda body over one parameter, into an OData-style
 * filter string. Build dispatches on node type: logical nodes recurse, comparisons hand each
 * operand to VisitMembers, negations are rewritten by HandleNotExpression and NegateFilter into
 * positive expressions and rebuilt, and calls to the Filter marker methods go through
 * HandleFunctionCall. VisitMembers writes parameter-rooted member paths through TreeBuilder and
 * Parser and sends anything else to CompilePredicate, which evaluates it. WriteObjectValue formats
 * literal values. The left operand must be written before the right, because the right side writes
 * the operator ahead of its value.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Text;

namespace WSGSharp
{
    /// <summary>
    /// Build OData FilterQuery from Expression
    /// </summary>
    public class FilterBuilder
    {
        /// <summary>
        /// Forwarded to each TreeBuilder that VisitMembers creates when resolving a member path;
        /// not otherwise used here.
        /// </summary>
        private readonly Func<MemberInfo, string> GetPrefix;
        /// <summary>
        /// When true, a member whose resolved JSON name is Id is written as $id instead of Id; the
        /// Id test itself does not depend on this flag.
        /// </summary>
        private readonly bool m_useLegacyWSGId;

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="getPrefix"></param>
        /// <param name="useLegacyWSGId"></param>
        public FilterBuilder(Func<MemberInfo, string> getPrefix, bool useLegacyWSGId = true)
        {
            GetPrefix = getPrefix;
            m_useLegacyWSGId = useLegacyWSGId;
        }

        /// <summary>
        /// Build OData filter expressions from Lambda expression
        /// </summary>
        /// <param name="predicate">Lambda expression</param>
        /// <returns></returns>
        public string Build(Expression predicate)
        {
            // Each call starts a fresh builder and returns its text; recursive calls use the
            // two-argument overload, which appends that returned text to the caller's builder.
            StringBuilder filterBuilder = new StringBuilder();
            switch (predicate.NodeType)
            {
                case ExpressionType.AndAlso:
                    BinaryExpression andExpr = (BinaryExpression)predicate;
                    {
                        // Only an OrElse operand is parenthesized, since and binds tighter than or
                        // in the output; e.g. a && (b || c) becomes a and (b or c).
                        bool parentheses = andExpr.Left.NodeType == ExpressionType.OrElse;
                        SurroundParentheses(() => Build(andExpr.Left, filterBuilder), filterBuilder, parentheses);
                    }
                    filterBuilder.Append(" and ");
                    {
                        bool parentheses = andExpr.Right.NodeType == ExpressionType.OrElse;
                        SurroundParentheses(() => Build(andExpr.Right, filterBuilder), filterBuilder, parentheses);
                    }
                    break;
                case ExpressionType.OrElse:
                    BinaryExpression orExpr = (BinaryExpression)predicate;
                    // Operands are written without parentheses here: and-operands bind tighter
                    // than or, and or is associative.
                    Build(orExpr.Left, filterBuilder);
                    filterBuilder.Append(" or ");
                    Build(orExpr.Right, filterBuilder);
                    break;
                case ExpressionType.Equal:
                    {
                        BinaryExpression eqExpr = (BinaryExpression)predicate;
                        // The left operand's return value picks the operator: an Id member turns
                        // equality into an in test, so x => x.Id == g writes the path and $id (or
                        // Id without legacy ids) followed by in ['<guid>'] instead of eq.
                        string expr = VisitMembers(eqExpr.Left, filterBuilder) ? "in" : "eq";
                        VisitMembers(eqExpr.Right, filterBuilder, expr);
                        break;
                    }
                case ExpressionType.NotEqual:
                    {
                        BinaryExpression eqExpr = (BinaryExpression)predicate;
                        // Same Id switch as for Equal, giving notin instead of ne.
                        string expr = VisitMembers(eqExpr.Left, filterBuilder) ? "notin" : "ne";
                        VisitMembers(eqExpr.Right, filterBuilder, expr);
                        break;
                    }
                case ExpressionType.LessThan:
                    {
                        BinaryExpression ltExpr = (BinaryExpression)predicate;
                        // The left call writes the member path with no operator; the right call
                        // then appends ' lt ' and the value.
                        VisitMembers(ltExpr.Left, filterBuilder);
                        VisitMembers(ltExpr.Right, filterBuilder, "lt");
                        break;
                    }
                case ExpressionType.GreaterThan:
                    {
                        BinaryExpression gtExpr = (BinaryExpression)predicate;
                        VisitMembers(gtExpr.Left, filterBuilder);
                        VisitMembers(gtExpr.Right, filterBuilder, "gt");
                        break;
                    }
                case ExpressionType.LessThanOrEqual:
                    {
                        BinaryExpression leqExpression = (BinaryExpression)predicate;
                        VisitMembers(leqExpression.Left, filterBuilder);
                        VisitMembers(leqExpression.Right, filterBuilder, "le");
                        break;
                    }
                case ExpressionType.GreaterThanOrEqual:
                    {
                        BinaryExpression geqExpression = (BinaryExpression)predicate;
                        VisitMembers(geqExpression.Left, filterBuilder);
                        VisitMembers(geqExpression.Right, filterBuilder, "ge");
                        break;
                    }
                case ExpressionType.MemberAccess:
                    {
                        // A bare member used as a condition, e.g. x => x.IsActive, is accepted
                        // only when GetPropertyOrFieldType reports bool, and it is rewritten to
                        // x.IsActive == true, which writes eq true.
                        Type propType = ((MemberExpression)predicate).Member.GetPropertyOrFieldType();
                        if (propType == typeof(bool))
                        {
                            ConstantExpression trueCostant = Expression.Constant(true);
                            BinaryExpression expr = Expression.Equal(predicate, trueCostant);
                            Build(expr, filterBuilder);
                        }
                        else
                        {
                            throw new NotSupportedException();
                        }
                        break;
                    }
                case ExpressionType.Not:
                    UnaryExpression notExpr = (UnaryExpression)predicate;
                    // Negations are never written as a not operator; they are first rewritten into
                    // an equivalent positive expression.
                    HandleNotExpression(notExpr, filterBuilder);
                    break;
                case ExpressionType.Call:
                    // Only calls to the WSGSharp.Filter marker methods are accepted.
                    HandleFunctionCall((MethodCallExpression)predicate, filterBuilder);
                    break;
                default:
                    // Any other node type, such as a bare constant or a parameter, is rejected.
                    throw new ArgumentOutOfRangeException(nameof(predicate), predicate.NodeType, "Not supported pedicate node type");
            }
            return filterBuilder.ToString();
        }

        /// <summary>
        /// Build OData filter expressions from lambda expression
        /// </summary>
        /// <param name="predicate">lambda expression</param>
        /// <param name="select">OData filter string builder</param>
        public void Build(Expression predicate, StringBuilder select)
        {
            // Appends the text of a fresh Build call, so the StringBuilder-based recursion in the
            // rest of the class rests on the string-returning overload.
            select.Append(Build(predicate));
        }

        /// <summary>
        /// Evaluates a sub-expression that does not depend on the lambda parameter, e.g. a captured
        /// local or a method call, by compiling it into a parameterless lambda and invoking it. An
        /// expression that refers to the parameter cannot compile this way, so it fails here.
        /// </summary>
        private void CompilePredicate(Expression predicate, StringBuilder select, string op)
        {
            try
            {
                object value = Expression.Lambda(predicate).Compile().DynamicInvoke();
                // Enum values are sent as numbers: the value's name is parsed back into the enum
                // type, and the result is cast to int.
                if (predicate.Type.IsEnum)
                {
                    object r = Enum.Parse(predicate.Type, value.ToString());
                    WriteObjectValue((int)r, select, op);
                }
                else
                {
                    WriteObjectValue(value, select, op);
                }
            }
            catch (Exception e)
            {
                // Every failure, including one raised while formatting the value, is wrapped with
                // the expression text in the message and the original as the inner exception.
                throw new Exception("Not possible to evaluate predicate: " + predicate, e);
            }
        }

        /// <summary>
        /// Handle function calls within predicate
        /// </summary>
        private void HandleFunctionCall(MethodCallExpression predicate, StringBuilder select)
        {
            var args = predicate.Arguments;
            MethodInfo method = predicate.Method;
            // The type name check ties this method to the Filter static class, whose methods throw
            // if run and so serve only as markers inside expression trees.
            if (method.ReflectedType != null && method.ReflectedType.FullName == "WSGSharp.Filter")
            {
                switch (method.Name)
                {
                    case "In":
                        // The first argument is written as a member path with no operator, and the
                        // second as the value or list after the operator; e.g. Filter.In(x.Code,
                        // codes), where codes is a collection that IsArrayOrList accepts holding a
                        // and b, gives the path followed by in ['a','b'].
                        VisitMembers(args[0], select);
                        VisitMembers(args[1], select, "in");
                        break;
                    case "NotIn":
                        VisitMembers(args[0], select);
                        VisitMembers(args[1], select, "notin");
                        break;
                    case "Like":
                        VisitMembers(args[0], select);
                        VisitMembers(args[1], select, "like");
                        break;
                    case "NotLike":
                        VisitMembers(args[0], select);
                        VisitMembers(args[1], select, "notlike");
                        break;
                    default:
                        throw new InvalidOperationException("Not supported predicate function");
                }
            }
            else
            {
                // Any other method in the predicate, e.g. string.Contains or a user method, is
                // rejected.
                throw new InvalidOperationException("Not supported predicate function");
            }
        }

        private void HandleNotExpression(UnaryExpression predicate, StringBuilder select)
        {
            switch (predicate.Operand.NodeType)
            {
                case ExpressionType.MemberAccess:
                    // !x.Flag on a bool member becomes x.Flag == false and is written with eq
                    // false; members of other types cannot be negated.
                    bool isNavigationBool = ((MemberExpression)predicate.Operand).Member.GetPropertyOrFieldType() == typeof(bool);
                    if (!isNavigationBool)
                    {
                        throw new NotSupportedException("Cannot invert a non boolean value with NOT operator");
                    }
                    ConstantExpression falseCostant = Expression.Constant(false);
                    BinaryExpression expr = Expression.Equal(predicate.Operand, falseCostant);
                    Build(expr, select);
                    break;
                case ExpressionType.AndAlso:
                    // De Morgan: !(a && b) is rebuilt as !a || !b, and !(a || b) as !a && !b; each
                    // inner Not comes back through here on a later pass.
                    NegateFilter(predicate, select, Expression.OrElse, negate: true);
                    break;
                case ExpressionType.OrElse:
                    NegateFilter(predicate, select, Expression.AndAlso, negate: true);
                    break;
                case ExpressionType.Equal:
                    // Comparisons flip to their complement, e.g. !(x.Age < 18) becomes x.Age >= 18
                    // and is written with ge.
                    NegateFilter(predicate, select, Expression.NotEqual);
                    break;
                case ExpressionType.NotEqual:
                    NegateFilter(predicate, select, Expression.Equal);
                    break;
                case ExpressionType.LessThan:
                    NegateFilter(predicate, select, Expression.GreaterThanOrEqual);
                    break;
                case ExpressionType.GreaterThan:
                    NegateFilter(predicate, select, Expression.LessThanOrEqual);
                    break;
                case ExpressionType.LessThanOrEqual:
                    NegateFilter(predicate, select, Expression.GreaterThan);
                    break;
                case ExpressionType.GreaterThanOrEqual:
                    NegateFilter(predicate, select, Expression.LessThan);
                    break;
                case ExpressionType.Not:
                    // A double negation is dropped and the inner operand is built directly.
                    Build(((UnaryExpression)predicate.Operand).Operand, select);
                    break;
                default:
                    // Reached for operands such as a negated Filter.In call, for which no rewrite
                    // exists.
                    throw new ArgumentOutOfRangeException(nameof(predicate), "Not possible to negate the predicate");
            }
        }

        /// <summary>
        /// Rebuilds the negated binary operand with exprFactory. With negate set, each side is
        /// first wrapped in Not, which the logical De Morgan cases need and the comparison cases
        /// must not do.
        /// </summary>
        private void NegateFilter(UnaryExpression predicate, StringBuilder select, Func<Expression, Expression, BinaryExpression> exprFactory, bool negate = false)
        {
            BinaryExpression binExpr = (BinaryExpression)predicate.Operand;
            Expression left = negate ? Expression.Not(binExpr.Left) : binExpr.Left;
            Expression right = negate ? Expression.Not(binExpr.Right) : binExpr.Right;
            BinaryExpression expr = exprFactory(left, right);
            Build(expr, select);
        }

        /// <summary>
        /// Runs func between ( and ) only when add is set, so the caller's output order is kept
        /// either way.
        /// </summary>
        private void SurroundParentheses(Action func, StringBuilder select, bool add)
        {
            if (add)
            {
                select.Append("(");
                func();
                select.Append(")");
            }
            else
            {
                func();
            }
        }

        /// <summary>
        /// Writes one operand of a comparison. A null op means a left operand, where only a member
        /// path may appear, written without an operator; with op set the operand is a right side
        /// and its text is preceded by the operator. Returns true only for a parameter-rooted
        /// member whose JSON name is Id, which Build uses to choose in or notin.
        /// </summary>
        private bool VisitMembers(Expression predicate, StringBuilder select, string op = null)
        {
            switch (predicate.NodeType)
            {
                case ExpressionType.Constant:
                    if (op == null)
                        throw new NotSupportedException("Constant on the left side of expression is not supported. Switch left and right operators.");
                    if (predicate.Type.IsEnum)
                    {
                        // Enum constants are written as numbers, as in CompilePredicate.
                        object r = Enum.Parse(predicate.Type, ((ConstantExpression)predicate).Value.ToString());
                        WriteObjectValue((int)r, select, op);
                    }
                    else
                    {
                        WriteObjectValue(((ConstantExpression)predicate).Value, select, op);
                    }
                    break;
                case ExpressionType.Convert:
                case ExpressionType.ConvertChecked:
                    {
                        UnaryExpression body = (UnaryExpression)predicate;
                        // Conversions are looked through, and the operand's result, including the
                        // Id flag, is passed on.
                        return VisitMembers(body.Operand, select, op);
                    }
                case ExpressionType.MemberAccess:
                    {
                        Expression parent = predicate;
                        // Walks down the chain of nested member accesses, e.g. from x.Address.City
                        // to x, to find what the path is rooted in.
                        while (parent != null)
                        {
                            if (parent.NodeType != ExpressionType.MemberAccess) break;
                            parent = ((MemberExpression)parent).Expression;
                        }

                        // A path rooted in the lambda parameter is a stored member path. Otherwise
                        // it is, e.g., a captured local, and is evaluated as a value.
                        if (parent != null && parent.NodeType == ExpressionType.Parameter)
                        {
                            TreeBuilder treeBuilder = new TreeBuilder(GetPrefix, true);
                            ObjNode node = treeBuilder.BuildSyntaxTree(predicate);
                            // TreeBuilder maps the member chain to nodes; the path of the leaf's
                            // parents is appended before the leaf name.
                            Parser.AppendParentPropertyPath(select, node.JsonNode);
                            if (op != null)
                            {
                                select.Append(" " + op + " ");
                            }
                            select.Append(m_useLegacyWSGId && node.JsonNode.Name == "Id"
                                ? "$id"
                                : node.JsonNode.Name);
                            return node.JsonNode.Name == "Id";
                        }
                        else
                        {
                            if (op == null)
                                throw new NotSupportedException("Constant on the left side of expression is not supported. Switch left and right operators.");
                            CompilePredicate(predicate, select, op);
                        }
                        break;
                    }
                default:
                    // Other nodes, e.g. method calls, array creation or arithmetic on captured
                    // values, are evaluated and written as values.
                    CompilePredicate(predicate, select, op);
                    break;
            }
            return false;
        }

        /// <summary>
        /// Formats a literal for the filter, preceded by op padded with spaces. Checks run in
        /// order: null, bool, Guid, DateTime, int, collection, then anything else as a quoted
        /// string.
        /// </summary>
        private void WriteObjectValue(object value, StringBuilder select, string op = null)
        {
            if (op != null)
            {
                op = " " + op + " ";
            }
            else
            {
                op = "";
            }
            if (value == null)
            {
                select.AppendFormat("{0}null", op);
            }
            else
            if (value is bool)
            {
                // bool.ToString gives True or False, which is lowered to true or false.
                select.AppendFormat("{0}{1}", op, value.ToString().ToLower());
            }
            else
            if (value is Guid)
            {
                // Under in or notin, a single Guid is wrapped in a one-element list, matching the
                // Id equality rewrite: in ['<guid>'].
                if (op == " in " || op == " notin ")
                {
                    select.AppendFormat("{0}['{1}']", op, value);
                }
                else
                {
                    select.AppendFormat("{0}'{1}'", op, value);
                }
            }
            else
            if (value is DateTime)
            {
                DateTime dt = (DateTime)value;
                // The value is converted to UTC and written in round-trip format inside
                // datetime'...'; ToUniversalTime treats a DateTime of Unspecified kind as local
                // time.
                select.AppendFormat("{0}datetime'{1}'", op, dt.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture));
            }
            else
            if (value is int)
            {
                // Only int is written bare; other numbers such as long or double fall through to
                // the quoted string case, e.g. 2.5 gives '2.5'.
                select.AppendFormat("{0}{1}", op, value);
            }
            else if (value.GetType().IsArrayOrList())
            {
                IEnumerable values = value as IEnumerable;
                int cnt = 0;

                select.AppendFormat("{0}[", op);
                foreach (object v in values)
                {
                    if (cnt != 0) select.Append(",");
                    // Items are written recursively with no operator and separated by commas, e.g.
                    // 1 and 2 after in give in [1,2], and strings give ['a','b'].
                    WriteObjectValue(v, select);
                    cnt++;
                }

                select.Append("]");
            }
            else
            {
                // Invariant culture keeps numbers independent of culture; single quotes are
                // doubled, then the whole text is URI-escaped, e.g. a b becomes 'a%20b'.
                string text = Uri.EscapeDataString(Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''"));
                // Same one-element list wrapping as for Guid.
                if (op == " in " || op == " notin ")
                {
                    select.AppendFormat("{0}['{1}']", op, text);
                }
                else
                {
                    select.AppendFormat("{0}'{1}'", op, text);
                }
            }
        }
    }
}
