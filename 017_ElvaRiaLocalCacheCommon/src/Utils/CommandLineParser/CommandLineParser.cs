/*
 * Fills a new instance of an options class from command-line arguments using McMaster
 * CommandLineUtils. Parse first turns each publicly settable property into a "--name" option, bool
 * as a flag and every other type as a single value, and keeps a setter closure for each option.
 * After the library parses the arguments, each option that was given writes its converted value
 * into the new object. Absent options leave the value set by the parameterless constructor.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using JetBrains.Annotations;
using McMaster.Extensions.CommandLineUtils;

namespace ElvaRia.LocalCache.Common.Utils.CommandLineParser
{
    public static class CommandLineParser
    {
        public static T Parse<T>(string[] args) where T : new()
        {
            var app = new CommandLineApplication(true);
            var t = typeof(T);
            var options = new List<KeyValuePair<OptionInfo, CommandOption>>();
            foreach (var prop in t.GetProperties())
            {
                // ignore read only properties
                if (prop.GetSetMethod() == null)
                {
                    continue;
                }

                var optionInfo = GetOptionInfo(prop);
                var option = AddOption(app, optionInfo);
                options.Add(new KeyValuePair<OptionInfo, CommandOption>(optionInfo, option));
            }
            
            // Must run before the values are read below, because this call stores the parsed
            // values in the CommandOption objects.
            app.Execute(args);

            var instance = new T();
            foreach (var option in options)
            {
                // Only options present on the command line are written. As a result a flag can
                // only ever be set to true, and other properties keep their defaults.
                if (option.Value.HasValue())
                {
                    option.Key.SetValue(option.Value, instance);
                }
            }

            return instance;
        }

        private static CommandOption AddOption(CommandLineApplication application, OptionInfo optionInfo)
        {
            var optionString = "--" + optionInfo.Option;
            return application.Option(optionString, optionInfo.Description, GetCommandOptionType(optionInfo.OptionType));
        }

        private static CommandOptionType GetCommandOptionType(OptionType optionType)
        {
            switch (optionType)
            {
                case OptionType.Flag:
                {
                    return CommandOptionType.NoValue;
                }
                case OptionType.Value:
                {
                    return CommandOptionType.SingleValue;
                }
                default:
                {
                    throw new ArgumentOutOfRangeException(nameof(optionType), optionType, null);
                }
            }
        }

        /// <summary>
        /// Only bool becomes a flag; bool? and every other type take a value.
        /// </summary>
        private static OptionType GetOptionType(Type type)
        {
            if (type == typeof(bool))
            {
                return OptionType.Flag;
            }

            return OptionType.Value;
        }

        private static OptionInfo GetOptionInfo(PropertyInfo prop)
        {
            var valueType = prop.PropertyType;
            var optionType = GetOptionType(valueType);

            var attr = prop.GetCustomAttribute<CommandLineOptionAttribute>();

            // Without the attribute, the name is the property name with its first letter lowered,
            // so BuildNumber becomes --buildNumber. The SetValue closure captures prop and the
            // computed types so Parse can apply the value later.
            return new OptionInfo()
            {
                Option = attr?.Option ?? FirstCharacterToLower(prop.Name),
                Description = attr?.Description,
                ValueType = valueType,
                OptionType = optionType,
                SetValue = (opt, instance) =>
                {
                    var val = GetOptionValue(opt, optionType, valueType);
                    prop.SetValue(instance, val);
                }
            };
        }

        private static string FirstCharacterToLower([NotNull] string str)
        {
            // Empty strings and names that already start in lowercase come back unchanged.
            if (string.IsNullOrEmpty(str) || char.IsLower(str, 0))
            {
                return str;
            }

            return char.ToLowerInvariant(str[0]) + str.Substring(1);
        }

        private static object GetOptionValue(CommandOption commandOption, OptionType optionType, Type type)
        {
            switch (optionType)
            {
                case OptionType.Flag:
                {
                    return FlagParser(commandOption);
                }
                case OptionType.Value:
                {
                    return ValueParser(commandOption, type);
                }
                default:
                {
                    throw new ArgumentOutOfRangeException();
                }
            }
        }

        private static object FlagParser([NotNull] CommandOption option)
        {
            // A flag's value is simply whether it appeared on the command line.
            return option.HasValue();
        }

        private static object ValueParser([NotNull] CommandOption option, [NotNull] Type type)
        {
            // Converts the text to the property type, for example "5" to int 5. Text that cannot
            // be converted makes Convert.ChangeType throw, and Parse throws with it.
            return Convert.ChangeType(option.Value(), type);
        }

        private class OptionInfo
        {
            public string Option { get; set; }
            public string Description { get; set; }
            public Type ValueType { get; set; }
            public OptionType OptionType { get; set; }
            public Action<CommandOption, Object> SetValue { get; set; }
        }
    }
}
