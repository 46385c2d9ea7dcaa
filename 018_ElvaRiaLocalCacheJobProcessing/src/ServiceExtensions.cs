/*
 * Wires job processing into an ASP.NET Core app: AddJobProcessing registers the job store, runner,
 * activator and service as singletons, and UseJobProcessing later builds a processor from them,
 * starts it and ties it to the host's stop events. AddJobProcessing must run before
 * UseJobProcessing, and IApplicationPaths must be registered elsewhere.
 */
using ElvaRia.LocalCache.JobProcessing.Activation;
using ElvaRia.LocalCache.JobProcessing.Activation.AspNet;
using ElvaRia.LocalCache.JobProcessing.Processes;
using ElvaRia.LocalCache.JobProcessing.Storage;
using ElvaRia.LocalCache.JobProcessing.Storage.LiteDb;
using ElvaRia.LocalCache.Common.Config.Application;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.JobProcessing
{
    public static class ServiceExtensions
    {
        public static void AddJobProcessing(this IServiceCollection services)
        {
            services.AddSingleton<IJobRunner, JobRunner>();
            services.AddSingleton<IJobActivator, AspNetJobActivator>();
            
            // A factory is needed because JobService's constructor is internal.
            services.AddSingleton<IJobService>(provider => new JobService(
                provider.GetRequiredService<IJobStore>(),
                provider.GetRequiredService<ILogger<JobService>>()));
            
            // Jobs persist in jobs.db under the application's data directory, shared by JobService
            // and the processor through this one singleton.
            services.AddSingleton<IJobStore>(provider => new LiteDbJobStore(provider.GetRequiredService<IApplicationPaths>().Data, "jobs.db"));
        }

        public static void UseJobProcessing(this IApplicationBuilder app, JobProcessorOptions options)
        {
            var jobStore = app.ApplicationServices.GetRequiredService<IJobStore>();
            var jobRunner = app.ApplicationServices.GetRequiredService<IJobRunner>();
            var loggerFactory = app.ApplicationServices.GetRequiredService<ILoggerFactory>();
            var jobProcessor = new JobProcessor(jobStore, jobRunner, loggerFactory, options);
            jobProcessor.Start();

            var lifetime = app.ApplicationServices.GetRequiredService<IApplicationLifetime>();

            // Stopping is signaled before Stopped, so the processor halts first and is disposed
            // afterwards.
            lifetime.ApplicationStopping.Register(() =>
            {
                jobProcessor.Stop();
            });
            
            lifetime.ApplicationStopped.Register(() =>
            {
                jobProcessor.Dispose();
            });
        }
    }
}
