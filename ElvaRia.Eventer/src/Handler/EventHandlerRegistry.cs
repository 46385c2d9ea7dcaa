using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;

namespace ElvaRia.Eventer.Handler
{
    /// <summary>
    /// The event handler types found in scanned assemblies: every concrete class implementing
    /// IEventHandler&lt;T&gt;. PublishAsync hands an event to each handler whose T the event is.
    /// </summary>
    public class EventHandlerRegistry
    {
        readonly object _sync = new object();
        readonly List<Type> _handlerTypes = new List<Type>();

        /// <summary>Records the handler types of an assembly; an assembly scanned twice adds nothing new.</summary>
        public void AddHandlers(Assembly assembly)
        {
            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                types = e.Types.Where(t => t != null).ToArray();
            }
            lock (_sync)
            {
                foreach (Type type in types.Where(t => t.IsClass && !t.IsAbstract && !t.ContainsGenericParameters && HandledEventTypes(t).Any()))
                {
                    if (!_handlerTypes.Contains(type))
                        _handlerTypes.Add(type);
                }
            }
        }

        /// <summary>The recorded handler types that handle events of <paramref name="eventType"/>, in the order found.</summary>
        public IList<Type> GetHandlerTypes(Type eventType)
        {
            lock (_sync)
            {
                return _handlerTypes.Where(h => HandledEventTypes(h).Any(t => t.IsAssignableFrom(eventType))).ToList();
            }
        }

        /// <summary>
        /// Hands the event to each of its handlers and completes when all have. A handler registered
        /// in the container as IEventHandler&lt;T&gt; is used as registered; any other is resolved,
        /// or created with its constructor's services, through ActivatorUtilities.
        /// </summary>
        public Task PublishAsync(IServiceProvider services, Event evt)
        {
            if (evt == null)
                throw new ArgumentNullException("evt");
            var tasks = new List<Task>();
            foreach (Type handlerType in GetHandlerTypes(evt.GetType()))
            {
                foreach (Type eventType in HandledEventTypes(handlerType).Where(t => t.IsAssignableFrom(evt.GetType())))
                {
                    Type contract = typeof(IEventHandler<>).MakeGenericType(eventType);
                    object handler = services.GetServices(contract).FirstOrDefault(h => h != null && h.GetType() == handlerType)
                        ?? ActivatorUtilities.GetServiceOrCreateInstance(services, handlerType);
                    Task task;
                    try
                    {
                        task = (Task)contract.GetMethod("HandleEventAsync").Invoke(handler, new object[] { evt });
                    }
                    catch (TargetInvocationException e)
                    {
                        ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                        throw;
                    }
                    if (task != null)
                        tasks.Add(task);
                }
            }
            return Task.WhenAll(tasks);
        }

        static IEnumerable<Type> HandledEventTypes(Type handlerType)
        {
            return handlerType.GetInterfaces()
                .Where(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEventHandler<>))
                .Select(i => i.GetGenericArguments()[0]);
        }
    }
}
