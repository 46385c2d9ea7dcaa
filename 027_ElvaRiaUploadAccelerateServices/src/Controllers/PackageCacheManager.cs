using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
  using System.ComponentModel.Design;
  using System.Diagnostics.Contracts;
  using System.IO;

  using ElvaRia.Upload.Components;

  /// <summary>
  /// Defines class to manage the cache files for OpenPackage service.
  /// </summary>
  internal class PackageCacheManager : IDisposable, IServiceProvider
  {
    /// <summary>
    /// Stores disposal status.
    /// </summary>
    private bool disposed;
    /// <summary>
    /// Stores defined services
    /// </summary>
    private ServiceContainer services;

    /// <summary>
    /// Stores the value of object to control access.
    /// </summary>
    private object accessLock;
    /// <summary>
    /// Stores the total size of cached files.
    /// </summary>
    private long totalSize;
    /// <summary>
    /// Stores the list of cached file paths.
    /// </summary>
    private List<string> fileList;

    #region Public Properties

    /// <summary>
    /// Gets or sets the maximum allowed size for cache files.
    /// </summary>
    public long MaximumSize { get; set; }

    /// <summary>
    /// Gets the total size of cached files.
    /// </summary>
    public long TotalSize
    {
      get { return totalSize; }
    }

    #endregion

    #region Construction/Destruction

    /// <summary>
    /// Initializes an instance of the <see cref="PackageCacheManager"/>
    /// class.
    /// </summary>
    /// <param name="parentProvider">The object to provide defined services.</param>
    public PackageCacheManager(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);

      accessLock = new object();
      totalSize = 0;
      fileList = new List<string>();

      //// 50G = 50 * 1024 * 1024 * 1024 = 53687091200
      this.MaximumSize = 53687091200L;
    }

    /// <summary>
    /// Destructs an instance of <see cref="PackageCacheManager"/>
    /// class.
    /// </summary>
    ~PackageCacheManager()
    {
      this.Dispose(false);
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Adds a file path to cache and checks if the cache size
    /// exceeds MaximumSize property value. If so, remove the 
    /// oldest cached file.
    /// </summary>
    /// <param name="filePath">The file to be added to cached.</param>
    public void Add(string filePath)
    {
      // Every change to fileList and totalSize happens under accessLock, so the two always change
      // together.
      lock (this.accessLock)
      {
        var fileInfo = new FileInfo(filePath);
        // totalSize is a running sum of the lengths read when files were added. Files that change
        // size later are not re-measured.
        this.totalSize += fileInfo.Length;
        // Paths are stored lower-cased so that Remove finds an entry whatever casing its caller
        // uses.
        this.fileList.Add(fileInfo.FullName.ToLower());

        //// Check if it exceeds the limit...
        while (totalSize > MaximumSize && fileList.Count > 1)
        {
          //// Remove the oldest file...

          var last = fileList[0];
          // The length must be read before the file is deleted. FileInfo.Length throws once the
          // file is gone.
          var fileInfoToRemove = new FileInfo(last);
          this.totalSize -= fileInfoToRemove.Length;

          FileUtil.DeleteFileSilently(fileInfoToRemove.FullName);
          fileList.RemoveAt(0);
        }
      }
    }

    /// <summary>
    /// Removes a file path from cache list and deletes the file.
    /// </summary>
    /// <param name="filePath">The file path to be removed from the cached list.</param>
    public void Remove(string filePath)
    {
      lock (this.accessLock)
      {
        var fileInfo = new FileInfo(filePath);

        var index = fileList.IndexOf(fileInfo.FullName.ToLower());

        if (index >= 0)
        {
          // The length is read before the delete for the same reason as in Add.
          this.totalSize -= fileInfo.Length;
          fileList.RemoveAt(index);
        }

        FileUtil.DeleteFileSilently(fileInfo.FullName);
      }
    }

    #endregion

    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if(services != null)
      {
        return services.GetService(serviceType);
      }
      return null;
    }

    #endregion

    #region IDisposable Members

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if (!disposed)
      {
        // This also runs from the finalizer, so cached files are deleted even when Dispose is
        // never called. Failures are swallowed so that the services still get disposed.
        try { this.DeleteAllCachedFiles(); }
        catch { /* Nothing to do... */ }

        try { services.Dispose(); }
        catch {/* Nothing to do... */}

        disposed = true;
      }
    }

    #endregion

    #region Helper Methods

    private void DeleteAllCachedFiles()
    {
      foreach (var filePath in this.fileList)
      {
        FileUtil.DeleteFileSilently(filePath);
      }
      this.fileList.Clear();
      this.totalSize = 0;
    }

    #endregion
  }
}
