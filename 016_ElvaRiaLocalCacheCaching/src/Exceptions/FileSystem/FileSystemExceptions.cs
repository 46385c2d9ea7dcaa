using ElvaRia.LocalCache.Caching.Exceptions;

namespace ElvaRia.LocalCache.Caching.Exceptions.FileSystem
{
    /// <summary>
    /// Base of the errors a repository's file system raises.
    /// </summary>
    public class FileSystemException : CachingException
    {
        public FileSystemException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// No free block is left in the file system; the store evicts and retries.
    /// </summary>
    public class FileSystemFullException : FileSystemException
    {
        public FileSystemFullException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// A new file system could not be created at the given path.
    /// </summary>
    public class FileSystemCreationException : FileSystemException
    {
        public FileSystemCreationException(string message) : base(message)
        {
        }
    }
}
