/*
 * Turns a lambda such as () => Name into the name of the property it reads, and throws when the
 * lambda's body is anything but a property access.
 */
using System;
using System.Linq.Expressions;
using System.Reflection;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Names of properties taken from expressions, for property change notifications: () => Name gives "Name"
    /// </summary>
    public static class PropertySupport
    {
        public static string ExtractPropertyName<T>(Expression<Func<T>> propertyExpression)
        {
            if (propertyExpression == null) throw new ArgumentNullException("propertyExpression");
            var member = propertyExpression.Body as MemberExpression;
            // A value-type property read as object is wrapped in a Convert node, so the body is a
            // UnaryExpression and the member access is its operand.
            if (member == null && propertyExpression.Body is UnaryExpression unary)
                member = unary.Operand as MemberExpression;
            // A field access is also a MemberExpression, but its Member is a FieldInfo, so it ends
            // up null here and is rejected.
            var property = member == null ? null : member.Member as PropertyInfo;
            if (property == null) throw new ArgumentException("The expression is not a property access", "propertyExpression");
            return property.Name;
        }
    }
}
