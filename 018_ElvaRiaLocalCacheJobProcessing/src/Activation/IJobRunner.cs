using System.Threading;
using ElvaRia.LocalCache.JobProcessing.Storage;

namespace ElvaRia.LocalCache.JobProcessing.Activation
{
    interface IJobRunner
    {
        void Run(IFetchedJob fetchedJob, CancellationToken cancellationToken);
    }
}
