/*
 * Creates the local sample data manager behind ISampleDataManager, passing the caller's service
 * provider straight through.
 */
using System;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    public static class SampleDataManagerFactory
    {
        public static ISampleDataManager CreateLocalManager(IServiceProvider parentProvider)
        {
            return new LocalSampleDataManager(parentProvider);
        }
    }
}
