using System;
using System.IO;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Updater
{
    /// <summary>
    /// Appends the updater's log lines to one file (the -log folder), from the given level up.
    /// </summary>
    public sealed class FileLoggerProvider : ILoggerProvider
    {
        private readonly string _path;
        private readonly LogLevel _minLevel;
        private readonly object _lock = new object();

        public FileLoggerProvider(string path, LogLevel minLevel)
        {
            _path = path;
            _minLevel = minLevel;
            Directory.CreateDirectory(Path.GetDirectoryName(path));
        }

        public ILogger CreateLogger(string categoryName) => new FileLogger(this, categoryName);

        public void Dispose()
        {
        }

        private void Write(string line)
        {
            lock (_lock)
                File.AppendAllText(_path, line + Environment.NewLine);
        }

        private sealed class FileLogger : ILogger
        {
            private readonly FileLoggerProvider _provider;
            private readonly string _category;

            public FileLogger(FileLoggerProvider provider, string category)
            {
                _provider = provider;
                _category = category;
            }

            public IDisposable BeginScope<TState>(TState state) => null;

            public bool IsEnabled(LogLevel logLevel) => logLevel >= _provider._minLevel;

            public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
            {
                if (!IsEnabled(logLevel))
                    return;
                _provider.Write($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} [{logLevel}] {_category}: {formatter(state, exception)}{(exception == null ? "" : Environment.NewLine + exception)}");
            }
        }
    }
}
