/*
 * Static guard methods that throw the matching argument exception when an input fails a check.
 */
using System;

namespace ElvaRia.LocalCache.Resources.Internal
{
    internal class CheckArgument
    {
        public static void IsStringNotEmpty(string argument, string argumentName)
        {
            // Null, empty and whitespace-only strings are all rejected.
            if (string.IsNullOrWhiteSpace(argument))
                throw new ArgumentException($"\"{argumentName}\" cannot be null.", argumentName);
        }

        public static void IsNotNull(object argument, string argumentName)
        {
            if (argument == null)
                throw new ArgumentNullException(argumentName, $"\"{argumentName}\" cannot be null.");
        }

        public static void IsNotOutOfRange(int argument, int min, int max, string argumentName)
        {
            // Both bounds are inclusive; passing the same value for min and max demands exactly
            // that value.
            if (argument < min || argument > max)
                throw new ArgumentOutOfRangeException(argumentName, $"{argumentName} has to be in the range of \"{min}\"-\"{max}\".");
        }
    }
}
