/*
 * Registers file system types by name, each with a mount function taking a path, a create function
 * taking CreateOptions and a destroy function taking a path, all given a logger factory; Mount,
 * Create and Destroy take that name, while Unmount takes the mounted instance.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs;

namespace ElvaRia.LocalCache.Caching
{
    public interface IFileSystemFactory
    {
        void RegisterFileSystem(string name,
            Func<string, ILoggerFactory, Task<IFileSystem>> mountFunc,
            Func<CreateOptions, ILoggerFactory, Task> createFunc,
            Func<string, ILoggerFactory, Task> destroyFunc);

        Task<Stores.IFileSystem> Mount(string name, string path);
        Task Unmount(Stores.IFileSystem fileSystem);
        Task Create(string name, CreateOptions createOptions);
        Task Destroy(string name, string path);
    }
}
