/*
 * Registers the socket layer for dependency injection. It adds the command router over the
 * assembly that holds the command classes, a replacement command selector, and singletons for
 * communication, message sending and the LiteDB-backed message queue.
 */
using System;
using System.Reflection;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Sockets.Abstractions;
using CommandRouter.Extensions;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using CommandRouter;
using ElvaRia.LocalCache.Sockets.Implementations.MessageQueue;
using ElvaRia.LocalCache.Sockets.Implementations.Commands;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;

namespace ElvaRia.LocalCache.Sockets.Implementations
{
    public static class ServiceExtensions
    {
        public static void AddSockets(this IServiceCollection services)
        {
            // The command router scans the assembly that contains AppUpdateCommand.
            var assembly = typeof(AppUpdateCommand).GetTypeInfo().Assembly;
            services.AddCommandRouter(assembly);
            // Replace swaps out any ICommandSelector already registered, such as one added by
            // AddCommandRouter, so it has to follow that call.
            services.Replace(ServiceDescriptor.Singleton<ICommandSelector>(sp => new CommandSelector()));

            services.AddSingleton<ICommunicationService, SocketCommunicationService>();
            services.AddSingleton<IServerMessageSender, ServerMessageSender>();

            // The factory is built with the data folder from IApplicationPaths, which is resolved
            // when the factory is first requested.
            services.AddSingleton<IMessageQueueLiteDbRepositoryFactory>(provider =>
            {
                var applicationPaths = provider.GetRequiredService<IApplicationPaths>();
                return new MessageQueueLiteDbRepositoryFactory(applicationPaths.Data);
            });
            services.AddSingleton<IMessageQueueRepository, MessageQueueRepository>();
            services.AddSingleton<IMessageQueueService, MessageQueueService>();
        }
    }
}
