/*
 * Converts a Job's reflective type and method to and from JobMethodData strings that the store can
 * persist, using assembly-qualified names.
 */
using System;
using System.Linq;
using System.Reflection;

namespace ElvaRia.LocalCache.JobProcessing
{
    static class JobHelper
    {
        /// <summary>
        /// Lets stored methods be found whether public, private, static or instance.
        /// </summary>
        private const BindingFlags Everything = BindingFlags.Instance | BindingFlags.NonPublic |
                                                BindingFlags.Public | BindingFlags.Static;

        internal static MethodInfo GetJobMethod(JobMethodData methodData)
        {
            var type = Type.GetType(methodData.TypeName);
            if (type == null)
            {
                throw new JobProcessorException($"Unknown type '{methodData.TypeName}'");
            }

            var parameterTypes = methodData.ParameterTypes.Select(Type.GetType).ToArray();

            // Matching on exact parameter types picks the right overload, e.g. Run(int) versus
            // Run(string).
            var method = type.GetMethod(methodData.MethodName, Everything, null, parameterTypes, null);
            if (method == null)
            {
                throw new JobProcessorException($"Failed to find method '{methodData.MethodName}' on type '{methodData.TypeName}'");
            }

            return method;
        }

        /// <summary>
        /// Stores job.Type, which is the expression's T and not necessarily the method's declaring
        /// type, so the later lookup starts from T.
        /// </summary>
        internal static JobMethodData CreateJobMethodData(Job job)
        {
            return new JobMethodData
            {
                TypeName = job.Type.AssemblyQualifiedName,
                MethodName = job.Method.Name,
                ParameterTypes = job.Method.GetParameters().Select(p => p.ParameterType.AssemblyQualifiedName)
            };
        }

        /// <summary>
        /// Returns null rather than throwing when the type can't be loaded.
        /// </summary>
        internal static Type GetJobType(JobMethodData methodData)
        {
            return Type.GetType(methodData.TypeName);
        }
    }
}
