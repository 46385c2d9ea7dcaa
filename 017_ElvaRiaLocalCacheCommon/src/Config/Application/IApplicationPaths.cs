/*
 * Contract for the application's directory locations, with one method that creates them and one
 * that lists them all; only Logs can be reassigned.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Common.Config.Application
{
    public interface IApplicationPaths
    {
        string Logs { get; set; }
        string Cache { get; }
        string Data { get; }
        string Base { get; }

        string Temp { get; }

        string Backup { get; }

        string NewUpdate { get; }

        void CreatePaths();

        IEnumerable<string> GetAllPaths();
    }
}
