// Stand-in for the CommandRouter library (not served on NuGet), with only what 021's socket commands use:
// command classes (Command with its Context.Items) whose methods carry [Command("name")], a table of those
// methods built by AddCommandRouter from an assembly, a selector that picks a method and its extra
// arguments from a command string, and a runner that creates the command class from the container,
// hands it the context items, converts the extra arguments to the method's parameters and awaits it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using CommandRouter.Attributes;
using CommandRouter.Commands;
using CommandRouter.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace CommandRouter.Attributes
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class CommandAttribute : Attribute
    {
        public string Name { get; }

        public CommandAttribute(string name)
        {
            Name = name;
        }
    }
}

namespace CommandRouter.Commands
{
    public class CommandContext
    {
        public IDictionary<string, object> Items { get; } = new Dictionary<string, object>();
    }

    /// <summary>Base of the command classes; the runner fills in the context before a method runs.</summary>
    public abstract class Command
    {
        public CommandContext Context { get; set; } = new CommandContext();
    }
}

namespace CommandRouter.Routing
{
    public interface ICommandTable
    {
        bool TryGetValue(string name, out CommandMethod commandMethod);
    }

    /// <summary>Command names are matched exactly (ordinal).</summary>
    public class CommandTable : ICommandTable
    {
        private readonly Dictionary<string, CommandMethod> _methods = new Dictionary<string, CommandMethod>(StringComparer.Ordinal);

        public void Add(CommandMethod method)
        {
            if (_methods.ContainsKey(method.Name))
                throw new InvalidOperationException("Command " + method.Name + " is declared twice");
            _methods.Add(method.Name, method);
        }

        public bool TryGetValue(string name, out CommandMethod commandMethod)
        {
            if (name == null)
            {
                commandMethod = null;
                return false;
            }

            return _methods.TryGetValue(name, out commandMethod);
        }

        public IEnumerable<string> Names => _methods.Keys;
    }
}

namespace CommandRouter
{
    /// <summary>A [Command] method and the command class that declares it.</summary>
    public class CommandMethod
    {
        public string Name { get; }
        public Type CommandType { get; }
        public MethodInfo Method { get; }

        public CommandMethod(string name, Type commandType, MethodInfo method)
        {
            Name = name;
            CommandType = commandType;
            Method = method;
        }
    }

    public interface ICommandSelector
    {
        /// <summary>The method the command string names (null for none) and the arguments that follow it.</summary>
        CommandMethod SelectCommand(string str, ICommandTable commandTable, out object[] extra);
    }

    /// <summary>The default selector: the first word names the command, the other words are its arguments.</summary>
    public class DefaultCommandSelector : ICommandSelector
    {
        public CommandMethod SelectCommand(string str, ICommandTable commandTable, out object[] extra)
        {
            var words = (str ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length > 0 && commandTable.TryGetValue(words[0], out var method))
            {
                extra = words.Skip(1).Cast<object>().ToArray();
                return method;
            }

            extra = null;
            return null;
        }
    }

    public interface ICommandRunner
    {
        /// <summary>
        /// Runs the command the string names with the given context items; false when no command fits.
        /// </summary>
        Task<bool> RunAsync(string command, IDictionary<string, object> contextItems = null);
    }

    public class CommandRunner : ICommandRunner
    {
        private readonly IServiceProvider _services;
        private readonly ICommandTable _table;
        private readonly ICommandSelector _selector;

        public CommandRunner(IServiceProvider services, ICommandTable table, ICommandSelector selector)
        {
            _services = services;
            _table = table;
            _selector = selector;
        }

        public async Task<bool> RunAsync(string command, IDictionary<string, object> contextItems = null)
        {
            var method = _selector.SelectCommand(command, _table, out var extra);
            if (method == null)
                return false;

            var instance = (Command)ActivatorUtilities.GetServiceOrCreateInstance(_services, method.CommandType);
            if (contextItems != null)
            {
                foreach (var item in contextItems)
                    instance.Context.Items[item.Key] = item.Value;
            }

            var parameters = method.Method.GetParameters();
            var arguments = new object[parameters.Length];
            for (var i = 0; i < parameters.Length; i++)
            {
                var value = extra != null && i < extra.Length ? extra[i] : null;
                arguments[i] = Convert(value, parameters[i]);
            }

            object result;
            try
            {
                result = method.Method.Invoke(instance, arguments);
            }
            catch (TargetInvocationException e) when (e.InnerException != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }

            if (result is Task task)
                await task.ConfigureAwait(false);
            return true;
        }

        /// <summary>Missing arguments are the parameter's default; text is converted to the parameter's type.</summary>
        private static object Convert(object value, ParameterInfo parameter)
        {
            var type = parameter.ParameterType;
            if (value == null || (value is string empty && empty.Length == 0 && type != typeof(string)))
            {
                if (parameter.HasDefaultValue) return parameter.DefaultValue;
                return type.IsValueType ? Activator.CreateInstance(type) : null;
            }

            if (type.IsInstanceOfType(value)) return value;
            var underlying = Nullable.GetUnderlyingType(type) ?? type;
            var text = value.ToString();
            if (underlying.IsEnum) return Enum.Parse(underlying, text, true);
            if (underlying == typeof(Guid)) return Guid.Parse(text);
            return System.Convert.ChangeType(text, underlying, CultureInfo.InvariantCulture);
        }
    }
}

namespace CommandRouter.Extensions
{
    public static class ServiceCollectionExtensions
    {
        /// <summary>
        /// Builds the command table from the [Command] methods of the assembly's Command classes and
        /// registers the table, the default selector, the runner and the command classes (transient).
        /// </summary>
        public static IServiceCollection AddCommandRouter(this IServiceCollection services, Assembly assembly)
        {
            var table = new CommandTable();
            foreach (var type in assembly.GetTypes().Where(t => t.IsClass && !t.IsAbstract && typeof(Command).IsAssignableFrom(t)))
            {
                foreach (var method in type.GetMethods(BindingFlags.Public | BindingFlags.Instance))
                {
                    foreach (var attribute in method.GetCustomAttributes<CommandAttribute>())
                        table.Add(new CommandMethod(attribute.Name, type, method));
                }

                services.AddTransient(type);
            }

            services.AddSingleton<ICommandTable>(table);
            services.AddSingleton<ICommandSelector, DefaultCommandSelector>();
            services.AddSingleton<ICommandRunner, CommandRunner>();
            return services;
        }
    }
}
