using System;
using System.Linq.Expressions;
using System.Reflection;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// Names of properties taken from expressions, for property change notifications
    /// </summary>
    public static class PropertySupport
    {
        /// <summary>
        /// Name of the property that the expression reads: () => Name gives "Name"
        /// </summary>
        public static string ExtractPropertyName<T>(Expression<Func<T>> propertyExpression)
        {
            if (propertyExpression == null) throw new ArgumentNullException("propertyExpression");
            MemberExpression member = propertyExpression.Body as MemberExpression;
            if (member == null && propertyExpression.Body is UnaryExpression)
                member = ((UnaryExpression)propertyExpression.Body).Operand as MemberExpression;
            PropertyInfo property = member == null ? null : member.Member as PropertyInfo;
            if (property == null) throw new ArgumentException("The expression is not a property access", "propertyExpression");
            return property.Name;
        }
    }
}
