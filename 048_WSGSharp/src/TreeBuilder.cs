/*
 * Builds a tree of ObjNode objects that records which members of a type take part, either by
 * walking the type with reflection or by interpreting a lambda. Supported lambdas include x =>
 * x.A.B, x => new { x.A }, x => new Dto { N = x.A } and x.Items.Select(...).ToArray(). The private
 * BuildSyntaxTree overloads dispatch on expression node type to helpers that add or reuse children
 * by member name, so repeated calls on one builder accumulate into the same root. Members carrying
 * RelatedClassAttribute are skipped by reflection and appear only when an expression names them;
 * in minimal mode they then get just an Id child unless IncludeAllProperties is set.
 * TreeBuilder<T> keeps one minimal builder per input value and merges their roots on demand.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace WSGSharp
{
    internal class TreeBuilder : ITreeBuilder
    {
        /// <summary>
        /// Maps each member to the prefix given to its new child node; Create uses the member name.
        /// </summary>
        private readonly Func<MemberInfo, string> m_getPrefix;
        /// <summary>
        /// Picks BuildSyntaxTreeForMemberAccessMin over Max for member-access expressions;
        /// reflection walks do not depend on it.
        /// </summary>
        private readonly bool m_isMinimal;
        /// <summary>
        /// Types whose members are being expanded on the current recursion path; this stops a
        /// self-referencing type from recursing forever.
        /// </summary>
        private readonly HashSet<Type> m_typesInBuild = new HashSet<Type>();
        public TreeBuilder(Func<MemberInfo, string> getPrefix, bool minimal)
        {
            // Root node with null name and prefix; every build entry point hangs its children
            // under it.
            this.ObjNode = new ObjNode(null, null);
            m_getPrefix = getPrefix;
            m_isMinimal = minimal;
        }

        public ObjNode ObjNode { get; }

        public static TreeBuilder Create(Type type)
        {
            var treeBuilder = new TreeBuilder(x => x.Name, false);
            treeBuilder.BuildSyntaxTree(type, treeBuilder.ObjNode);
            return treeBuilder;
        }

        /// <summary>
        /// Builds the same minimal tree as CreateForOutput; with no expression, the whole of T is
        /// walked by reflection.
        /// </summary>
        public static TreeBuilder CreateForInput<T>(Func<MemberInfo, string> getPrefix,  System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression = null)
        {
            var treeBuilder = new TreeBuilder(getPrefix, true);
            treeBuilder.BuildSyntaxTree<T>(propertyAccessExpression);
            return treeBuilder;
        }

        public static TreeBuilder CreateForOutput<T>(Func<MemberInfo, string> getPrefix,  System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression = null)
        {
            var treeBuilder = new TreeBuilder(getPrefix, true);
            treeBuilder.BuildSyntaxTree<T>(propertyAccessExpression);
            return treeBuilder;
        }

        public ObjNode BuildSyntaxTree(System.Linq.Expressions.LambdaExpression propertyAccessExpression)
        {
            return BuildSyntaxTree(propertyAccessExpression.Body, this.ObjNode);
        }

        public ObjNode BuildSyntaxTree(System.Linq.Expressions.Expression propertyAccessExpression)
        {
            // Unwraps a lambda, so callers may pass either a lambda or its body.
            return propertyAccessExpression is System.Linq.Expressions.LambdaExpression lamdaExprBody
                ? BuildSyntaxTree(lamdaExprBody.Body, this.ObjNode)
                : BuildSyntaxTree(propertyAccessExpression, this.ObjNode);
        }

        public ObjNode BuildSyntaxTree<T>(System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression = null)
        {
            ObjNode property = null;
            if (propertyAccessExpression != null)
                property = BuildSyntaxTree(propertyAccessExpression, this.ObjNode);
            else
                BuildSyntaxTree(typeof(T), this.ObjNode);

            // Returns the selected node when the expression ends in a member access or Select
            // call, otherwise the root.
            return property ?? this.ObjNode;
        }

        public void BuildSyntaxTreeByReflection(Type type)
        {
            BuildSyntaxTree(type, this.ObjNode);
        }

        /// <summary>
        /// Module of the core library: any non-collection type defined there, such as string, int
        /// or DateTime, is a leaf with no children.
        /// </summary>
        private static readonly Module s_clrModule = typeof(object).Module;
        private void BuildSyntaxTree(Type type, ObjNode objNode)
        {
            // Enums and Uri are also treated as leaf values.
            if ((!type.IsArrayOrList() && type.Module == s_clrModule) || type.IsEnum || type == typeof(Uri))
                return;

            ObjNode child;
            // Reflection adds every eligible member, so the node is flagged as holding the full
            // member set.
            objNode.JsonNode.ContainsAllProperties = true;

            // A collection gets no level of its own: the node is flagged as an array and the
            // element type's members are added directly under it, so List<Item> yields one array
            // node carrying Item's members.
            if (type.IsArrayOrList())
            {
                var elementType = type.GetArrayElementType();
                objNode.IsArray = objNode.JsonNode.IsArray = true;
                this.BuildSyntaxTree(elementType, objNode);

                // An element of a core-library type or an enum has no members to add.
                if (elementType.Module == s_clrModule || elementType.IsEnum)
                    return;

                type = elementType;
            }

            // a type whose members are being built above this node (a property of its own type, a cycle) is not built again
            if (!m_typesInBuild.Add(type))
                return;

            // Takes only writable public properties and non-constant public fields; read-only
            // properties are left out.
            var members = new List<MemberInfo>();
            members.AddRange(type.GetProperties().Where(x => x.CanWrite));
            members.AddRange(type.GetFields().Where(x => !x.IsLiteral));

            // Relation members are left out of reflection walks; they are added only when an
            // expression selects them.
            foreach (var item in members.Where(x => x.GetCustomAttributes<RelatedClassAttribute>().SingleOrDefault() == null))
            {
                // Reuses a child of the same name, so rebuilding or combining with
                // expression-built nodes adds no duplicates.
                child = objNode[item.Name] ?? objNode.AddChild(new ObjNode(item.Name, m_getPrefix(item)));

                var childType = item.GetPropertyOrFieldType();
                if (childType.IsArrayOrList() || (childType.Module != s_clrModule && !childType.IsEnum))
                {
                    this.BuildSyntaxTree(childType, child);
                }
            }

            // Removing the type on the way back lets a sibling member of the same type elsewhere
            // still be expanded, so only true cycles are cut. For class Node { Node Parent; Node[]
            // Kids; }, Node is expanded once, and Parent and Kids get nodes with no children.
            m_typesInBuild.Remove(type);
        }

        private ObjNode BuildSyntaxTree(System.Linq.Expressions.Expression propertyAccessExpression, ObjNode objNode)
        {
            ObjNode property = null;

            // Convert appears because Func<T, object> boxes value-typed bodies, and Parameter (x
            // => x) walks the whole parameter type. Any other form, such as a constant or
            // arithmetic, throws.
            switch (propertyAccessExpression.NodeType)
            {
                case System.Linq.Expressions.ExpressionType.MemberInit:
                    this.BuildSyntaxTreeForMemberInit((System.Linq.Expressions.MemberInitExpression)propertyAccessExpression, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.New:
                    this.BuildSyntaxTreeForNewObject((System.Linq.Expressions.NewExpression)propertyAccessExpression, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.Call:
                    property = this.BuildSyntaxTreeForCall((System.Linq.Expressions.MethodCallExpression)propertyAccessExpression, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.Parameter:
                    this.BuildSyntaxTree(propertyAccessExpression.Type, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.Convert:
                    this.BuildSyntaxTree(((System.Linq.Expressions.UnaryExpression)propertyAccessExpression).Operand, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.MemberAccess:
                    property = this.BuildSyntaxTreeForMemberAccess((System.Linq.Expressions.MemberExpression)propertyAccessExpression, objNode);
                    break;
                case System.Linq.Expressions.ExpressionType.Lambda:
                    this.BuildSyntaxTree(((System.Linq.Expressions.LambdaExpression)propertyAccessExpression).Body, objNode);
                    break;
                default:
                    throw new ArgumentException("Not supported expression.");
            }

            // Only Call and MemberAccess yield a selected node; other forms return the node passed
            // in.
            return property ?? objNode;
        }

        private ObjNode BuildSyntaxTreeForCall(System.Linq.Expressions.MethodCallExpression exprBody, ObjNode objNode)
        {
            var type = exprBody.Arguments[0].Type;

            // Handles x.Items.Select(...).ToArray(): the source of ToArray has type IEnumerable<>,
            // so the inner Select call is processed and its node returned.
            if (exprBody.Method.Name == "ToArray" && type.IsGenericType && type.GetGenericTypeDefinition() == typeof(IEnumerable<>))
            {
                return this.BuildSyntaxTreeForCall((System.Linq.Expressions.MethodCallExpression)exprBody.Arguments[0], objNode);
            }

            // Select must be called directly on an array or list. Its first argument is cast to
            // MemberExpression, so a source that is not a member access throws
            // InvalidCastException.
            if (exprBody.Method.Name != "Select" || !type.IsArrayOrList())
            {
                throw new ArgumentException("Not supported expression.");
            }

            var arg0 = (System.Linq.Expressions.MemberExpression)exprBody.Arguments[0];
            var property = this.BuildSyntaxTreeForMemberAccess(arg0, objNode);

            // The selector lambda is built under the collection's node, so i => i.Name adds Name
            // under Items.
            this.BuildSyntaxTree((System.Linq.Expressions.LambdaExpression)exprBody.Arguments[1], property);

            return property;
        }

        private ObjNode BuildSyntaxTreeForMemberAccess(System.Linq.Expressions.MemberExpression exprBody, ObjNode objNode)
        {
            ObjNode property = m_isMinimal
                ? BuildSyntaxTreeForMemberAccessMin(exprBody, objNode)
                : BuildSyntaxTreeForMemberAccessMax(exprBody, objNode);

            return property;
        }

        /// <summary>
        /// Recurses to the innermost member first, so for x.A.B the node A is made under objNode
        /// and B under A. Each level, not only the last, is then expanded with all members of its
        /// type.
        /// </summary>
        private ObjNode BuildSyntaxTreeForMemberAccessMax(System.Linq.Expressions.MemberExpression exprBody, ObjNode objNode)
        {
            ObjNode node = objNode;
            if (exprBody.Expression is System.Linq.Expressions.MemberExpression subExpressionBody)
            {
                node = BuildSyntaxTreeForMemberAccessMax(subExpressionBody, objNode);
            }

            ObjNode child = node[exprBody.Member.Name] ?? node.AddChild(new ObjNode(exprBody.Member.Name, m_getPrefix(exprBody.Member)));

            // When the attribute is present, the node is marked as a relation and the attribute's
            // class, direction, relation and schema names are copied into it.
            var relatedClass = exprBody.Member.GetCustomAttributes<RelatedClassAttribute>().SingleOrDefault();
            if (relatedClass != null)
            {
                child.IsRelation = child.JsonNode.IsRelation = true;
                child.RelationInfo = new RelationInfo
                {
                    ClassName = relatedClass.ClassName,
                    Direction = relatedClass.Direction,
                    RelationName = relatedClass.RelationName,
                    SchemaName = relatedClass.SchemaName,
                };
            }

            BuildSyntaxTree(exprBody.Type, child);
            return child;
        }

        private ObjNode BuildSyntaxTreeForMemberAccessMin(System.Linq.Expressions.MemberExpression exprBody, ObjNode objNode)
        {
            // Members are pushed from the outermost back toward the parameter and enumerated
            // root-first: for x.A.B.C the code pushes C, B, A and then walks A, B, C.
            var members = new Stack<MemberInfo>();
            members.Push(exprBody.Member);

            var nextExpression = exprBody.Expression;
            // The walk stops at the parameter or at any non-member expression, such as a method
            // call result.
            while (nextExpression.NodeType == System.Linq.Expressions.ExpressionType.MemberAccess)
            {
                var subExpressionBody = (System.Linq.Expressions.MemberExpression)nextExpression;
                if (!(subExpressionBody.Member is PropertyInfo) && !(subExpressionBody.Member is FieldInfo))
                {
                    break;
                }

                members.Push(subExpressionBody.Member);
                nextExpression = subExpressionBody.Expression;
            }

            // Intermediate nodes are only created or reused, never expanded; only the last member
            // gets its type's members.
            ObjNode child = objNode;
            bool includingAllProperties = false;
            foreach (var item in members)
            {
                child = child[item.Name] ?? child.AddChild(new ObjNode(item.Name, m_getPrefix(item)));

                var relatedClass = item.GetCustomAttributes<RelatedClassAttribute>().SingleOrDefault();
                if (relatedClass != null)
                {
                    child.IsRelation = child.JsonNode.IsRelation = true;
                    child.RelationInfo = new RelationInfo
                    {
                        ClassName = relatedClass.ClassName,
                        Direction = relatedClass.Direction,
                        RelationName = relatedClass.RelationName,
                        SchemaName = relatedClass.SchemaName,
                    };
                    // IncludeAllProperties on any relation along the path applies to the final
                    // node.
                    includingAllProperties = includingAllProperties || relatedClass.IncludeAllProperties;
                }
            }

            // Only the final node's relation flag matters here: a non-relation last member is
            // expanded fully even when an earlier member was a relation.
            if (child.IsRelation)
            {
                if (includingAllProperties)
                {
                    BuildSyntaxTree(exprBody.Type, child);
                }
                else
                {
                    // Without IncludeAllProperties a relation gets only an Id child with prefix
                    // "Id", and is flagged as an array when the member is a collection.
                    if (exprBody.Type.IsArrayOrList())
                        child.IsArray = child.JsonNode.IsArray = true;

                    if (child["Id"] == null)
                        child.AddChild(new ObjNode("Id", "Id"));
                }
            }
            else
            {
                BuildSyntaxTree(exprBody.Type, child);
            }

            return child;
        }

        private void BuildSyntaxTreeForMemberInit(System.Linq.Expressions.MemberInitExpression exprBody, ObjNode objNode)
        {
            // Accepts only new Dto { ... } with a parameterless constructor and at least one
            // binding.
            if (exprBody.NewExpression.Arguments.Count() != 0
                || exprBody.NewExpression.Members != null
                || exprBody.Bindings.Count == 0)
            {
                throw new ArgumentException("Not supported expression.");
            }

            // Bindings are cast to MemberAssignment, so nested list or member initializers throw
            // InvalidCastException. Each value is built from the root objNode, not under the bound
            // member, so new Dto { N = x.A.B } adds A and then B under objNode.
            foreach (var belemnt in exprBody.Bindings.Cast<System.Linq.Expressions.MemberAssignment>())
            {
                switch (belemnt.Expression.NodeType)
                {
                    case System.Linq.Expressions.ExpressionType.MemberAccess:
                        this.BuildSyntaxTreeForMemberAccess((System.Linq.Expressions.MemberExpression)belemnt.Expression, objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.New:
                        this.BuildSyntaxTreeForNewObject((System.Linq.Expressions.NewExpression)belemnt.Expression, objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.MemberInit:
                        this.BuildSyntaxTreeForMemberInit((System.Linq.Expressions.MemberInitExpression)belemnt.Expression, objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.Call:
                        this.BuildSyntaxTreeForCall((System.Linq.Expressions.MethodCallExpression)belemnt.Expression, objNode);
                        break;
                    default:
                        throw new ArgumentOutOfRangeException(nameof(exprBody), belemnt.Expression.NodeType, "Not supported binding expression node type");
                }
            }

            // Compares the names of the result type's non-relation public properties and fields,
            // read-only ones included, with the bound names. If Dto has P and Q but only P is
            // bound, Q remains and the flag stays unset.
            var membersWithInheritanceOfProperitesFromBaseClasses = exprBody.Type.GetProperties().Where(x => !x.GetCustomAttributes<RelatedClassAttribute>().Any()).Select(x => x.Name);
            var membersWithInheritanceOfFieldsFromBaseClasses = exprBody.Type.GetFields().Where(x => !x.GetCustomAttributes<RelatedClassAttribute>().Any()).Select(x => x.Name);
            var bindedMembers = exprBody.Bindings.Where(x => !x.Member.GetCustomAttributes<RelatedClassAttribute>().Any()).Select(x => x.Member.Name);
            if (!membersWithInheritanceOfProperitesFromBaseClasses.Concat(membersWithInheritanceOfFieldsFromBaseClasses).Except(bindedMembers).Any())
            {
                objNode.JsonNode.ContainsAllProperties = true;
            }

        }

        private void BuildSyntaxTreeForNewObject(System.Linq.Expressions.NewExpression exprBody, ObjNode objNode)
        {
            // Anonymous types list one member per constructor argument. A constructor call with
            // arguments but no member mapping, where Members is null and counts as 0, therefore
            // throws.
            int argsCount = exprBody.Arguments.Count();
            int membersCount = exprBody.Members == null ? 0 : exprBody.Members.Count;

            if (argsCount != membersCount)
            {
                throw new ArgumentException("Argument and member count does not match", nameof(exprBody));
            }

            for (int i = 0; i < argsCount; i++)
            {
                switch (exprBody.Arguments[i].NodeType)
                {
                    case System.Linq.Expressions.ExpressionType.New:
                        this.BuildSyntaxTreeForNewObject((System.Linq.Expressions.NewExpression)exprBody.Arguments[i], objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.MemberInit:
                        this.BuildSyntaxTreeForMemberInit((System.Linq.Expressions.MemberInitExpression)exprBody.Arguments[i], objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.MemberAccess:
                        this.BuildSyntaxTreeForMemberAccess((System.Linq.Expressions.MemberExpression)exprBody.Arguments[i], objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.Parameter:
                        this.BuildSyntaxTree(exprBody.Arguments[i].Type, objNode);
                        break;
                    case System.Linq.Expressions.ExpressionType.Call:
                        var argumentAsMethodCall = (System.Linq.Expressions.MethodCallExpression)exprBody.Arguments[i];
                        // A call declared to return a NewExpression is compiled and run during the
                        // build, and the tree it returns is walked as if written inline.
                        if (argumentAsMethodCall.Method.ReturnType == typeof(System.Linq.Expressions.NewExpression))
                        {
                            var newExpression = System.Linq.Expressions.Expression
                                .Lambda(System.Linq.Expressions.Expression.Convert(argumentAsMethodCall, typeof(System.Linq.Expressions.NewExpression)))
                                .Compile()
                                .DynamicInvoke() as System.Linq.Expressions.NewExpression;

                            this.BuildSyntaxTreeForNewObject(newExpression, objNode);
                        }
                        else
                        {
                            // Any other call must take the Select or ToArray form that
                            // BuildSyntaxTreeForCall accepts.
                            this.BuildSyntaxTreeForCall(argumentAsMethodCall, objNode);
                        }
                        break;
                    default:
                        throw new ArgumentOutOfRangeException(nameof(exprBody),
                            exprBody.Arguments[i].NodeType,
                            "Not supported argument type");
                }
            }
        }
    }

    /// <summary>
    /// Gives each distinct input, matched with Equals, its own minimal TreeBuilder, and merges
    /// their trees when ObjNode is read.
    /// </summary>
    internal class TreeBuilder<T> : ITreeBuilder, IExpressionBuilderInternal<T>, IExpressionBuilder<T>
    {
        private readonly Func<MemberInfo, string> m_getPrefix;

        public TreeBuilder(Func<MemberInfo, string> getPrefix)
        {
            m_getPrefix = getPrefix;
        }

        /// <summary>
        /// Searched linearly in insertion order, and that order decides which root GenerateObjNode
        /// merges into.
        /// </summary>
        private readonly List<KeyValuePair<T, TreeBuilder>> m_data = new List<KeyValuePair<T, TreeBuilder>>();

        public void Add(T input, System.Linq.Expressions.Expression<Func<T, object>> propertyAccessExpression)
        {
            // Invalidates the cached merged node, so the next ObjNode read regenerates it.
            m_objNodeGenerated = false;
            var treeBuilder = m_data.Where(x => x.Key.Equals(input)).Select(x => x.Value).FirstOrDefault();
            if (treeBuilder == null)
            {
                treeBuilder = new TreeBuilder(m_getPrefix, true);
                m_data.Add(new KeyValuePair<T, TreeBuilder>(input, treeBuilder));
            }

            // A null expression walks all of T by reflection.
            treeBuilder.BuildSyntaxTree<T>(propertyAccessExpression);
        }

        public void Add<TExprBld>(T input, System.Linq.Expressions.Expression<Func<T, TExprBld>> accessExpression, IExpressionBuilder<TExprBld> expressionBuilder)
        {
            m_objNodeGenerated = false;
            var treeBuilder = m_data.Where(x => x.Key.Equals(input)).Select(x => x.Value).FirstOrDefault();
            if (treeBuilder == null)
            {
                treeBuilder = new TreeBuilder(m_getPrefix, true);
                m_data.Add(new KeyValuePair<T, TreeBuilder>(input, treeBuilder));
            }

            var target = treeBuilder.ObjNode;
            // Without an access expression, the nested builder's nodes merge at the root of a full
            // reflection tree of T. With one, they merge under the selected member, whose children
            // from this build are cleared first so only the nested selection remains.
            if (accessExpression == null)
                treeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
            {
                target = treeBuilder.BuildSyntaxTree((System.Linq.Expressions.LambdaExpression)accessExpression);
                target.ClearChilds();
            }

            // expressionBuilder must be a TreeBuilder<TExprBld> or the cast throws; each of its
            // per-input roots is merged in turn, rather than its cached merged node.
            foreach (var item in ((TreeBuilder<TExprBld>)expressionBuilder).Data)
            {
                target.MergeChilds(item.Value.ObjNode);
            }
        }

        public void Add<TChld>(T parentInput, TChld childInput, System.Linq.Expressions.Expression<Func<T, TChld>> childAccessExpression, System.Linq.Expressions.Expression<Func<TChld, object>> childInputExpression)
        {
            // Wraps one child selection in a temporary builder and grafts it under the member
            // chosen by childAccessExpression.
            var expressionBuilder = new TreeBuilder<TChld>(m_getPrefix);
            expressionBuilder.Add(childInput, childInputExpression);
            this.Add(parentInput, childAccessExpression, expressionBuilder);
        }

        public IEnumerable<KeyValuePair<T, TreeBuilder>> Data => m_data;

        private bool m_objNodeGenerated = false;

        private ObjNode m_objNode;
        public ObjNode ObjNode
        {
            get
            {
                // The merged tree is cached until an Add call resets the flag.
                if (!m_objNodeGenerated)
                {
                    m_objNode = this.GenerateObjNode();
                }

                return m_objNode;
            }
        }

        private ObjNode GenerateObjNode()
        {
            // The flag is set first, so an empty builder caches and returns null.
            m_objNodeGenerated = true;

            ObjNode res = null;
            foreach (var item in m_data.Select(x => x.Value.ObjNode))
            {
                if (res == null)
                {
                    // The first input's root is the accumulator: later roots are merged into that
                    // builder's own node, not into a copy.
                    res = item;
                }
                else
                {
                    res.MergeChilds(item);
                }
            }

            return res;
        }
    }
}
