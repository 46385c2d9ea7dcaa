using System;
using System.Threading;
using System.Threading.Tasks;
using App.Metrics;
using ElvaRia.LocalCache.Statistics.Abstractions;
using Microsoft.Extensions.DependencyInjection;

namespace ElvaRia.LocalCache.Statistics.Implementations.AppMetrics
{
    public static class ServiceExtensions
    {
        /// <summary>
        /// The logger and the output generator share one App.Metrics root, so the output shows
        /// every metric the logger's contexts create.
        /// </summary>
        public static IServiceCollection AddAppMetrics(this IServiceCollection services)
        {
            var metrics = new MetricsBuilder().Build();
            services.AddSingleton<IMetrics>(metrics);
            services.AddSingleton<IStatisticsLogger>(new AppMetricsStatisticsLogger(metrics));
            services.AddSingleton<IStatisticsOutputGenerator>(new AppMetricsOutputGenerator(metrics));
            return services;
        }

        /// <summary>
        /// Hands the output to the registered IStatisticsReporter every ReportInterval until the
        /// token is cancelled; a failed report is skipped and the next one is tried.
        /// </summary>
        public static Task StartReporting(this IServiceProvider services, CancellationToken cancellationToken)
        {
            var reporter = services.GetService<IStatisticsReporter>();
            var outputGenerator = services.GetService<IStatisticsOutputGenerator>();
            if (reporter == null || outputGenerator == null)
            {
                return Task.CompletedTask;
            }

            return Task.Run(async () =>
            {
                while (!cancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        await Task.Delay(reporter.ReportInterval, cancellationToken).ConfigureAwait(false);
                        await reporter.ReportAsync(await outputGenerator.GetOutput().ConfigureAwait(false)).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException)
                    {
                        break;
                    }
                    catch (Exception)
                    {
                        // The next interval tries again.
                    }
                }
            });
        }
    }
}
