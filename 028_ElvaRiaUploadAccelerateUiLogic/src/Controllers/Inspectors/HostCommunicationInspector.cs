/*
 * Checks that the remote library host can be reached by creating a remote library info manager for
 * HostUri, loading its data and counting the record ids it returns. Run reports each step through
 * an optional displayer, always disposes the manager once it exists, and clears the message only
 * on success. A failure while loading data or reading ids passes through FormatException, which
 * adds a connection hint when the endpoint was not found. Services come from a private
 * ServiceContainer chained to the parent provider.
 */
using System;
using System.Linq;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.UiLogic.Controllers;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers.Inspectors
{
  class HostCommunicationInspector : IInspector
  {
    #region IInspector Members

    void IInspector.Inspect()
    {
      Run();
    }

    #endregion

    #region IDisposable Members

    /// <summary>
    /// Same dispose pattern as the conversion inspector: the container is disposed once, exceptions
    /// from it are swallowed, and finalization is suppressed.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    protected virtual void Dispose(bool disposing)
    {
      if (!this.disposed)
      {
        try
        {
          this.services.Dispose();
        }
        catch { }
      }
      this.disposed = true;
    }
    bool disposed = false;

    #endregion

    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
        return services.GetService(serviceType);
      return null;
    }

    #endregion

    #region Interface

    public HostCommunicationInspector(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
    }
    ~HostCommunicationInspector()
    {
      Dispose(false);
    }
    ServiceContainer services;

    public Uri HostUri
    {
      get { return this.hostUri; }
      set
      {
        if (this.hostUri != value)
          this.hostUri = value;
      }
    }
    Uri hostUri;

    public IDisplayer Displayer
    {
      get { return displayer; }
      set
      {
        if (this.displayer != value)
          this.displayer = value;
      }
    }
    IDisplayer displayer;

    #endregion

    void Run()
    {
      if (this.displayer != null)
      {
        // When a displayer is set, a missing host URI fails here with setup guidance before any
        // connection is attempted.
        if (this.hostUri == null)
          throw new Exception(@"No COSA host information is provided. Please install and configure ElvaRia Library Server. If your ElvaRia Library Server is installed at another machine, please install and configure ElvaRia Library Manager instead.");
        this.displayer.Message = string.Format(@"Connecting to COSA host at {0}...", hostUri.AbsoluteUri);
      }
      // The manager is created outside the try, so an exception from the factory is not
      // reformatted and there is no manager to dispose.
      ILibraryInfoManager mgr = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(this, this.hostUri);
      if (this.displayer != null)
        this.displayer.Message = @"Retrieving library data from COSA host...";
      try
      {
        try
        {
          mgr.InitializeData();
          // Count() enumerates the returned ids; for example, three ids produce the message "3
          // library record(s) retrieved.".
          var ids = mgr.GetRecordIds();
          if (this.displayer != null)
            this.displayer.Message = string.Format(@"{0} library record(s) retrieved.", ids.Count());
        }
        catch (Exception ex)
        {
          Exception finalException = FormatException(ex);
          throw finalException;
        }
      }
      finally
      {
        // The manager is cast to IDisposable for cleanup, which runs both on success and while a
        // reformatted exception is propagating.
        if (mgr != null)
          ((IDisposable)mgr).Dispose();
      }

      if (this.displayer != null)
        this.displayer.Message = string.Empty;
    }

    /// <summary>
    /// Only an EndpointNotFoundException is rewrapped, using CRLF separators, the host URI's port
    /// (a host on port 8080 yields "Port 8080") and the original message; any other exception is
    /// returned unchanged and rethrown as it is.
    /// </summary>
    Exception FormatException(Exception originalException)
    {
      string msg = null;
      Exception e = originalException;
      if ((originalException is System.ServiceModel.EndpointNotFoundException))
      {
        msg = string.Format(
          @"COSA could not find the COSA host in the ElvaRia Library Server machine. Please start an instance of COSA in the ElvaRia Library Server machine, or restart all of the instances of COSA there.{0}{0}In addition, please make sure Port {1} in ElvaRia Library Server machine is accessible by all of the machines running COSA.{0}{0}{2}",
          "\r\n",
          this.hostUri.Port,
          originalException.Message);
        e = new Exception(msg, originalException);
      }

      return e;
    }
  }
}
