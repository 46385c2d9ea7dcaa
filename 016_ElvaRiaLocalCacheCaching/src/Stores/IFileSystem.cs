using System;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Caching.Stores
{
    public interface IFileSystem : IDisposable
    {
        /// <summary>
        /// The path passed when the file system was mounted.
        /// </summary>
        string MountPath { get; }

        string TypeName { get; }

        /// <summary>
        /// Create a new file in the repository.
        /// </summary>
        Task<uint> FileCreate();

        /// <summary>
        /// Open an existing file for reading.
        /// </summary>
        Task<IFileSystemFile> FileOpen(uint fileId, CancellationToken cancellationToken);

        /// <summary>
        /// Delete an existing file in the repository.
        /// </summary>
        Task FileDelete(uint fileId, bool force = false);

        /// <summary>
        /// Check to see if a given fileId is currently open.
        /// </summary>
        bool FileIsOpen(uint fileId);

        /// <summary>
        /// Existence is separate from being open; see FileIsOpen.
        /// </summary>
        Task<bool> FileExists(uint fileId);

        /// <summary>
        /// Sets a new maximum size in bytes for the repository.
        /// </summary>
        Task Grow(ulong maxSize);

        FileSystemStats GetStats();
    }

    public interface IFileSystemFile : IDisposable
    {
        /// <summary>
        /// Unique Id of the file object inside the repository.
        /// </summary>
        uint FileId { get; }

        /// <summary>
        /// Length of file in bytes.
        /// </summary>
        long Length { get; }

        /// <summary>
        /// The block size configured for the repository that owns this file and all of its blocks.
        /// </summary>
        int BlockSize { get; }

        /// <summary>
        /// Position is a byte offset within the file, not a block number.
        /// </summary>
        Task WriteAsync(long position, byte[] buffer, int offset, int count);

        /// <summary>
        /// The return value is the count of bytes actually read and can be less than count.
        /// </summary>
        Task<int> ReadAsync(long position, byte[] buffer, int offset, int count);
    }
}
