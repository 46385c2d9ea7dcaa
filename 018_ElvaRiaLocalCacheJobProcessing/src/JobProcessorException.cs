/*
 * Reports job resolution and storage errors as a LocalCacheException subtype.
 */
using ElvaRia.LocalCache.Common.Exceptions;

namespace ElvaRia.LocalCache.JobProcessing
{
    public class JobProcessorException : LocalCacheException
    {
        public JobProcessorException(string message) : base(message)
        {
        }
    }
}
