/*
 * Immutable holder of an application's name and version, both fixed at construction and exposed
 * through IApplicationInformation.
 */
using System;

namespace ElvaRia.LocalCache.Common.Application
{
    public class ApplicationInformation : IApplicationInformation
    {
        public string Version { get; }
        public string Name { get; }

        public ApplicationInformation(string name, string version)
        {
            Name = name;
            Version = version;
        }
    }
}
