/*
 * Turns a LINQ ordering chain such as OrderBy(...).ThenByDescending(...) into a comma-separated
 * sort clause of property and asc or desc pairs. CollectOrderInstructions walks the call chain
 * from the outermost call inward and pushes one instruction per call onto a stack. Build then
 * checks that the chain starts with exactly one OrderBy before writing each entry. Property paths
 * come from a TreeBuilder made with the supplied prefix function, and a leaf named Id is written
 * as $id unless legacy ids are turned off.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Text;

namespace WSGSharp
{
    internal class Sorter
    {
        private class Instruction
        {
            public enum DirectionType
            {
                Ascending,
                Descending
            }

            public enum OrderType
            {
                OrderBy,
                ThenBy
            }

            public DirectionType Direction { get; set; }
            public string Property { get; set; }
            public OrderType Type { get; set; }
        }

        /// <summary>
        /// Handed unchanged to every TreeBuilder that resolves a key selector.
        /// </summary>
        private readonly Func<MemberInfo, string> GetPrefix;
        private readonly bool m_useLegacyWSGId;

        public Sorter(Func<MemberInfo, string> getPrefix, bool useLegacyWSGId = true)
        {
            GetPrefix = getPrefix;
            m_useLegacyWSGId = useLegacyWSGId;
        }

        public string Build(Expression expr)
        {
            StringBuilder builder = new StringBuilder();

            Stack<Instruction> orderInstructions = new Stack<Instruction>();
            CollectOrderInstructions(expr, orderInstructions);

            // The innermost call is pushed last, so Peek sees the first call in source order. An
            // empty chain, two OrderBy calls, or a chain starting with ThenBy all throw.
            if (orderInstructions.Count == 0 ||
                orderInstructions.Count(x => x.Type == Instruction.OrderType.OrderBy) > 1 ||
                orderInstructions.Peek().Type != Instruction.OrderType.OrderBy)
                throw new ArgumentException();

            bool first = true;
            // Stack enumeration runs from top to bottom, which restores source order. For
            // ThenByDescending(OrderBy(p, x => x.Name), x => x.Id), with selectors resolving to
            // Name and Id, the output is "Name asc,$id desc".
            foreach (var instruction in orderInstructions)
            {
                if (!first)
                {
                    builder.Append(',');
                }

                first = false;
                builder.AppendFormat("{0} {1}", instruction.Property, instruction.Direction == Instruction.DirectionType.Ascending ? "asc" : "desc");
            }

            return builder.ToString();

        }

        public void Build(Expression expr, StringBuilder select)
        {
            select.Append(Build(expr));
        }

        private void CollectOrderInstructions(Expression expr, Stack<Instruction> orderInstructions)
        {
            switch (expr.NodeType)
            {
                // The parameter at the root ends the walk. Any other root node type falls to the
                // default case and throws.
                case ExpressionType.Parameter:
                    break;
                case ExpressionType.Call:
                    var methodCallExpressionExpr = (MethodCallExpression)expr;

                    var instruction = new Instruction();
                    switch (methodCallExpressionExpr.Method.Name)
                    {
                        case "OrderBy":
                            instruction.Type = Instruction.OrderType.OrderBy;
                            instruction.Direction = Instruction.DirectionType.Ascending;
                            break;
                        case "ThenBy":
                            instruction.Type = Instruction.OrderType.ThenBy;
                            instruction.Direction = Instruction.DirectionType.Ascending;
                            break;
                        case "OrderByDescending":
                            instruction.Type = Instruction.OrderType.OrderBy;
                            instruction.Direction = Instruction.DirectionType.Descending;
                            break;
                        case "ThenByDescending":
                            instruction.Type = Instruction.OrderType.ThenBy;
                            instruction.Direction = Instruction.DirectionType.Descending;
                            break;
                        default:
                            throw new ArgumentOutOfRangeException("expr", "Not supported call expression");
                    }
                    
                    // Only the form with a source and a key selector is accepted, so overloads
                    // that also take a comparer are rejected.
                    if (methodCallExpressionExpr.Arguments.Count != 2)
                    {
                        throw new ArgumentException("Call expression has wrong amount of arguments");
                    }

                    TreeBuilder treeBuilder = new TreeBuilder(GetPrefix, true);
                    var orderByObjNode = treeBuilder.BuildSyntaxTree(methodCallExpressionExpr.Arguments[1]);

                    StringBuilder propertyStringBuilder = new StringBuilder();
                    Parser.AppendParentPropertyPath(propertyStringBuilder, orderByObjNode.JsonNode);
                    // The parent path is written first, then the leaf name. A leaf named Id
                    // becomes $id when m_useLegacyWSGId is true, which is the constructor default.
                    propertyStringBuilder.Append(m_useLegacyWSGId && orderByObjNode.JsonNode.Name == "Id" ? "$id" : orderByObjNode.JsonNode.Name);

                    instruction.Property = propertyStringBuilder.ToString();
                    orderInstructions.Push(instruction);

                    // The source is walked after the push, so earlier calls in the chain land
                    // above later ones on the stack.
                    CollectOrderInstructions(methodCallExpressionExpr.Arguments[0], orderInstructions);

                    break;
                default:
                    throw new ArgumentOutOfRangeException("expr", expr.NodeType, "Expression type not supported");
            }
        }
    }
}
