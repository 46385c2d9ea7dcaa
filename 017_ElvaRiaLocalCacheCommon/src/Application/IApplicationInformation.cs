/*
 * Read-only contract exposing an application's name and version strings.
 */
using System;

namespace ElvaRia.LocalCache.Common.Application
{
    public interface IApplicationInformation
    {
        string Version { get; }
        string Name { get; }
    }
}
