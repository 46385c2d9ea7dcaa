/*
 * Turns a lambda such as x => x.Send(id, "hi") into a reflective description of the call: target
 * type, MethodInfo and argument values taken at capture time. Jobs carry that description to the
 * store, which serializes it, and are rebuilt from stored data when fetched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Utils;

namespace ElvaRia.LocalCache.JobProcessing
{
    internal class Job
    {
        public Job(Type type, MethodInfo method, object[] args)
        {
            Type = type;
            Method = method;
            Args = args;
        }

        public Type Type { get; }

        public MethodInfo Method { get; }

        public object[] Args { get; }

        /// <summary>
        /// Short type name plus method name, e.g. "Mailer.Send"; used in logs and display names.
        /// </summary>
        public string FunctionName => Type.Name + "." + Method.Name;

        public static Job FromExpression<T>(Expression<Action<T>> method)
        {
            return FromExpression(method, typeof(T));
        }

        public static Job FromExpression<T>(Expression<Func<T, Task>> method)
        {
            return FromExpression(method, typeof(T));
        }

        private static Job FromExpression(LambdaExpression lambda, Type type)
        {
            if (lambda == null)
            {
                throw new ArgumentNullException(nameof(lambda));
            }

            // Only a method call body is accepted; a property read such as x => x.Name throws
            // here.
            if (!(lambda.Body is MethodCallExpression mce))
            {
                throw new ArgumentException("Expression is not a MethodCallExpression", nameof(lambda));
            }

            // The public overloads always pass typeof(T), so the method's declaring type is only a
            // fallback.
            type = type ?? mce.Method.DeclaringType;
            var methodInfo = mce.Method;
            var methodArguments = GetExpressionValues(mce.Arguments);

            return new Job(type, methodInfo, methodArguments);
        }

        private static object[] GetExpressionValues(IEnumerable<Expression> expressions)
        {
            return expressions.Select(GetExpressionValue).ToArray();
        }

        /// <summary>
        /// Constants are read directly; captured variables and other expressions are evaluated now,
        /// so later changes to them don't reach the job.
        /// </summary>
        private static object GetExpressionValue(Expression expression)
        {
            if (expression is ConstantExpression constantExpression)
            {
                return constantExpression.Value;
            }

            return CachedExpressionCompiler.Evaluate(expression);
        }
    }
}
