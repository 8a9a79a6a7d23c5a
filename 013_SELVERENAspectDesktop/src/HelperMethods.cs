using System;
using System.Linq.Expressions;

namespace SELVEREN.Aspect.Desktop
{
    public static class HelperMethods
    {
        /// <summary>
        /// Gives the name of the property a lambda reads, e.g. "Filter" for () => Filter, so
        /// change notifications name their property without a string literal.
        /// </summary>
        public static string GetPropertyName<T>(Expression<Func<T>> propertyExpression)
        {
            if (propertyExpression == null)
            {
                throw new ArgumentNullException("propertyExpression");
            }

            Expression body = propertyExpression.Body;

            // Value-type properties arrive boxed in a conversion to object.
            var unary = body as UnaryExpression;
            if (unary != null && unary.NodeType == ExpressionType.Convert)
            {
                body = unary.Operand;
            }

            var member = body as MemberExpression;
            if (member == null)
            {
                throw new ArgumentException("The expression does not read a property.", "propertyExpression");
            }

            return member.Member.Name;
        }
    }
}
