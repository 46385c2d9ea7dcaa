using System;

namespace ElvaRia.LocalCache.Caching.Exceptions
{
    /// <summary>
    /// Base of the errors the file cache raises.
    /// </summary>
    public class CachingException : Exception
    {
        public CachingException(string message) : base(message)
        {
        }

        public CachingException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    /// <summary>
    /// A folder or file of the cache could not be used (e.g. a repository folder that does not exist).
    /// </summary>
    public class CachingIOException : CachingException
    {
        public CachingIOException(string message) : base(message)
        {
        }
    }

    public class RepositoryNotFoundException : CachingException
    {
        public Guid RepositoryId { get; }

        public RepositoryNotFoundException(Guid repositoryId) : base("Repository " + repositoryId + " not found")
        {
            RepositoryId = repositoryId;
        }
    }

    /// <summary>
    /// A file id that does not exist in a repository's file system.
    /// </summary>
    public class FileNotFoundException : CachingException
    {
        public FileNotFoundException(string message) : base(message)
        {
        }
    }
}
