/*
 * Background-process filter that lets jobs run only while IApplicationState.IsReady is true. The
 * state is read on every ShouldRun call, so a change in readiness applies at the next check.
 */
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.JobProcessing.Processes;

namespace ElvaRia.LocalCache.JobProcessorFilters
{
    public class ApplicationReadyFilter : IBackgroundProcessFilter
    {
        private readonly IApplicationState _applicationState;

        public ApplicationReadyFilter(IApplicationState applicationState)
        {
            _applicationState = applicationState;
        }

        public bool ShouldRun()
        {
            return _applicationState.IsReady;
        }
    }
}
