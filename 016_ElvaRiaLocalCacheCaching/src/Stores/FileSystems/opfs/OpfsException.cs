using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    /// <summary>
    /// A page or container that breaks the opfs format's rules.
    /// </summary>
    public class OpfsException : FileSystemException
    {
        public OpfsException(string message) : base(message)
        {
        }
    }
}
