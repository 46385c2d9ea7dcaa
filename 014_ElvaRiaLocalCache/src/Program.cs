using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Common.Utils.CommandLineParser;
using ElvaRia.LocalCache.Resources;
using ElvaRia.LocalCache.Utils;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache
{
    /// <summary>
    /// ElvaRia.LocalCache.exe [--env development|staging|production]: reads appsettings.json beside
    /// the program, serves HTTP on Port and HTTPS on SecurePort at each BindAddress, and runs until
    /// Ctrl+C or SIGTERM.
    /// </summary>
    public static class Program
    {
        public static IApplicationInformation Information { get; } =
            new ApplicationInformation(typeof(Program).Assembly.GetName().Name, typeof(Program).Assembly.GetName().Version.ToString());

        public static void Main(string[] args)
        {
            var arguments = CommandLineParser.Parse<StartupArguments>(args);
            var basePath = AppDomain.CurrentDomain.BaseDirectory;
            var settings = new ConfigurationBuilder().SetBasePath(basePath).AddJsonFile("appsettings.json").Build();

            var configuration = new ApplicationConfiguration(settings);
            var paths = new ApplicationPaths(basePath, settings.GetConfigValue<string>("DataPath"));
            paths.CreatePaths();

            var loggingConfig = new LoggingConfig(configuration.LogDebug, Information);
            loggingConfig.ConfigureLogFiles(paths.Logs);
            loggingConfig.ConfigureConsole();

            var initializer = new Initializer();
            var host = new WebHostBuilder()
                .UseKestrel(options =>
                {
                    var addresses = configuration.BindAddresses.Count > 0 ? configuration.BindAddresses : new List<IPAddress> { IPAddress.Any };
                    foreach (var address in addresses)
                    {
                        options.Listen(address, configuration.Port);
                        options.Listen(address, configuration.SecurePort, listen => listen.UseHttps(SslCertificate.GetCertificate()));
                    }
                })
                .UseContentRoot(basePath)
                .UseEnvironment(arguments.Environment)
                .ConfigureServices(services =>
                {
                    services.AddSingleton(initializer);
                    services.AddSingleton<IApplicationConfiguration>(configuration);
                    services.AddSingleton<IApplicationPaths>(paths);
                })
                .UseStartup<Startup>()
                .Build();

            loggingConfig.ConfigureRemoteLog(host.Services.GetRequiredService<ILocalCacheApiClient>(), host.Services.GetRequiredService<IDeviceStore>());
            loggingConfig.AddLogger(host.Services.GetRequiredService<ILoggerFactory>());

            var engine = new LocalCacheEngine(host, initializer);
            engine.Start();

            var stop = new ManualResetEventSlim();
            var stopped = new ManualResetEventSlim();
            Console.CancelKeyPress += (sender, e) =>
            {
                e.Cancel = true;
                stop.Set();
            };
            AppDomain.CurrentDomain.ProcessExit += (sender, e) =>
            {
                stop.Set();
                stopped.Wait();
            };
            stop.Wait();

            engine.Stop();
            stopped.Set();
        }
    }
}
