using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Caching
{
    /// <summary>
    /// Hands mount, create and destroy to the file system type registered under the name (ignoring case).
    /// </summary>
    public class FileSystemFactory : IFileSystemFactory
    {
        private readonly ConcurrentDictionary<string, Registration> _fileSystems =
            new ConcurrentDictionary<string, Registration>(StringComparer.OrdinalIgnoreCase);
        private readonly ILoggerFactory _loggerFactory;

        public FileSystemFactory(ILoggerFactory loggerFactory)
        {
            _loggerFactory = loggerFactory;
        }

        public void RegisterFileSystem(string name, Func<string, ILoggerFactory, Task<IFileSystem>> mountFunc,
            Func<CreateOptions, ILoggerFactory, Task> createFunc, Func<string, ILoggerFactory, Task> destroyFunc)
        {
            _fileSystems[name] = new Registration(mountFunc, createFunc, destroyFunc);
        }

        public Task<IFileSystem> Mount(string name, string path) => Get(name).Mount(path, _loggerFactory);

        public Task Unmount(IFileSystem fileSystem)
        {
            fileSystem.Dispose();
            return Task.CompletedTask;
        }

        public Task Create(string name, CreateOptions createOptions) => Get(name).Create(createOptions, _loggerFactory);

        public Task Destroy(string name, string path) => Get(name).Destroy(path, _loggerFactory);

        private Registration Get(string name)
        {
            if (name == null || !_fileSystems.TryGetValue(name, out var registration))
                throw new FileSystemException("Unknown file system type " + name);
            return registration;
        }

        private class Registration
        {
            public Func<string, ILoggerFactory, Task<IFileSystem>> Mount { get; }
            public Func<CreateOptions, ILoggerFactory, Task> Create { get; }
            public Func<string, ILoggerFactory, Task> Destroy { get; }

            public Registration(Func<string, ILoggerFactory, Task<IFileSystem>> mount, Func<CreateOptions, ILoggerFactory, Task> create,
                Func<string, ILoggerFactory, Task> destroy)
            {
                Mount = mount;
                Create = create;
                Destroy = destroy;
            }
        }
    }
}
