using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Text;

namespace ElvaRia.LocalCache.Common.Utils
{
    /// <summary>
    /// Evaluates an expression to its value. Constants are lifted out into an array, so expressions of the same
    /// shape (e.g. the same closure field of each call) share one compiled delegate.
    /// </summary>
    internal static class CachedExpressionCompiler
    {
        private static readonly ConcurrentDictionary<string, Func<object[], object>> Compiled =
            new ConcurrentDictionary<string, Func<object[], object>>();

        public static object Evaluate(Expression expression)
        {
            var hoister = new ConstantHoister();
            var body = hoister.Visit(expression);
            var key = hoister.Shape.Append(body).ToString();
            var func = Compiled.GetOrAdd(key, _ =>
                Expression.Lambda<Func<object[], object>>(Expression.Convert(body, typeof(object)), hoister.Constants).Compile());
            return func(hoister.Values.ToArray());
        }

        private sealed class ConstantHoister : ExpressionVisitor
        {
            public readonly ParameterExpression Constants = Expression.Parameter(typeof(object[]), "constants");
            public readonly List<object> Values = new List<object>();
            public readonly StringBuilder Shape = new StringBuilder();

            public override Expression Visit(Expression node)
            {
                if (node != null)
                {
                    Shape.Append(node.NodeType).Append(':').Append(node.Type.AssemblyQualifiedName).Append(';');
                }
                return base.Visit(node);
            }

            protected override Expression VisitConstant(ConstantExpression node)
            {
                Values.Add(node.Value);
                return Expression.Convert(Expression.ArrayIndex(Constants, Expression.Constant(Values.Count - 1)), node.Type);
            }
        }
    }
}
