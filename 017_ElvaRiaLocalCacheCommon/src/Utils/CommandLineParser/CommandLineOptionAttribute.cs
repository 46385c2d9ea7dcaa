/*
 * Overrides the option name of a settable property and adds help text, both read by
 * CommandLineParser; the name is written after "--".
 */
using System;

namespace ElvaRia.LocalCache.Common.Utils.CommandLineParser
{
    [AttributeUsage(AttributeTargets.Property)]
    public class CommandLineOptionAttribute : Attribute
    {
        internal string Option { get; }
        internal string Description { get; }

        public CommandLineOptionAttribute(string option, string description = null)
        {
            Option = option;
            Description = description;
        }
    }
}
