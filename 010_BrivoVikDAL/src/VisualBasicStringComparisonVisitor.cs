using System.Linq.Expressions;
using System.Reflection;

namespace BrivoVik.DAL
{
    /// <summary>
    /// Visual Basic compiles a string comparison in a query (a = b, a &lt;&gt; b, a &lt; b...) as
    /// Operators.CompareString(a, b, textCompare) compared with 0, which EF Core 3.1 cannot translate.
    /// This rewrites it as the comparison C# would write: a == b, a != b, or string.Compare(a, b) against 0.
    /// </summary>
    public class VisualBasicStringComparisonVisitor : ExpressionVisitor
    {
        private static readonly MethodInfo StringCompareMethod = typeof(string).GetMethod(nameof(string.Compare), new[] { typeof(string), typeof(string) });

        protected override Expression VisitBinary(BinaryExpression node)
        {
            if (node.Left is MethodCallExpression call
                && call.Method.Name == "CompareString"
                && call.Method.DeclaringType?.FullName == "Microsoft.VisualBasic.CompilerServices.Operators"
                && node.Right is ConstantExpression constant && Equals(constant.Value, 0))
            {
                var left = Visit(call.Arguments[0]);
                var right = Visit(call.Arguments[1]);
                if (node.NodeType == ExpressionType.Equal || node.NodeType == ExpressionType.NotEqual)
                    return Expression.MakeBinary(node.NodeType, left, right);
                return Expression.MakeBinary(node.NodeType, Expression.Call(StringCompareMethod, left, right), constant);
            }
            return base.VisitBinary(node);
        }
    }
}
