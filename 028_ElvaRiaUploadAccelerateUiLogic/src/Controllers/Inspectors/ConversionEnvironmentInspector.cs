/*
 * Checks that the machine can encode video to H.264 by writing an AVI sample and a WMV sample to
 * temporary files and running an encoder validator over each in turn. Run drives both checks and
 * updates an optional displayer's message at each step, clearing it only when both checks succeed.
 * Services such as the sample data manager and the temp file controller are resolved through a
 * private ServiceContainer built over the parent provider. Any failure is rewrapped with a
 * product-level message before it leaves Inspect.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil;
using System.IO;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers.Inspectors
{
  class ConversionEnvironmentInspector : IInspector
  {
    #region IInspector Members

    void IInspector.Inspect()
    {
      Run();
    }

    #endregion

    #region IDisposable Members

    /// <summary>
    /// Standard dispose pattern: the service container is disposed once, and the runtime is told
    /// the finalizer no longer needs to run.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    protected virtual void Dispose(bool disposing)
    {
      // The disposed flag makes repeated calls no-ops, and any exception from disposing the
      // container is swallowed so disposal cannot throw.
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

    /// <summary>
    /// Requests go to the private container, which answers from its own registrations and otherwise
    /// asks the parent provider given to the constructor.
    /// </summary>
    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
        return services.GetService(serviceType);
      return null;
    }

    #endregion

    #region Interface

    public ConversionEnvironmentInspector(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
    }
    ~ConversionEnvironmentInspector()
    {
      Dispose(false);
    }
    ServiceContainer services;

    public IDisplayer Displayer
    {
      get { return this.displayer; }
      set
      {
        if (this.displayer != value)
          this.displayer = value;
      }
    }

    #endregion

    #region Run

    void Run()
    {
      if (this.displayer != null)
        this.displayer.Message = @"Validating encoding environment...";
      // The AVI check runs first; if it throws, the WMV check is skipped and the displayer keeps
      // its last progress message.
      try
      {
        InspectAviToH264EncodingEnvironment();
        InspectWmvToH264EncodingEnvironment();
      }
      catch (Exception ex)
      {
        Exception finalException = FormatException(ex);
        throw finalException;
      }

      if (this.displayer != null)
        this.displayer.Message = string.Empty;
    }
    /// <summary>
    /// Returns the path of a temporary file with the given extension that holds the contents of
    /// source; both callers delete this file themselves.
    /// </summary>
    string CreateFile(Stream source, string extension)
    {
      CvTempFileController tempFileController = this.GetService<CvTempFileController>();
      string file = tempFileController.GetTempFile(extension, false);
      source.SaveToFile(file);

      return file;
    }
    void InspectAviToH264EncodingEnvironment()
    {
      ISampleDataManager sampleDataManager = this.GetService<ISampleDataManager>();
      string file = null;
      Stream stream = null;
      try
      {
        if (this.displayer != null)
          this.displayer.Message = @"Retrieving AVI sample data...";
        stream = sampleDataManager.GetAviDataSample();
        file = CreateFile(stream, ".avi");
        if (this.displayer != null)
          this.displayer.Message = @"Validating AVI to MP4 encoding...";
        using (EncoderValidator validator = new EncoderValidator(this))
          validator.ValidateH264EncoderComponents(file);
      }
      finally
      {
        // Cleanup runs whether or not validation succeeded; if retrieval failed before a file was
        // created, file is still null, and the resulting delete failure is swallowed like any
        // other.
        try { System.IO.File.Delete(file); }
        catch { }
        try
        {
          if (stream != null)
            stream.Dispose();
        }
        catch { }
      }
    }

    /// <summary>
    /// Follows the same sequence as the AVI check, using the WMV sample and a .wmv temporary file.
    /// </summary>
    void InspectWmvToH264EncodingEnvironment()
    {
      ISampleDataManager sampleDataManager = this.GetService<ISampleDataManager>();
      string file = null;
      Stream stream = null;
      try
      {
        if (this.displayer != null)
          this.displayer.Message = @"Retrieving WMV sample data...";
        stream = sampleDataManager.GetWmvDataSample();
        file = CreateFile(stream, ".wmv");
        if (this.displayer != null)
          this.displayer.Message = @"Validating WMV to MP4 encoding...";
        using (EncoderValidator validator = new EncoderValidator(this))
          validator.ValidateH264EncoderComponents(file);
      }
      finally
      {
        try { System.IO.File.Delete(file); }
        catch { }
        try
        {
          if (stream != null)
            stream.Dispose();
        }
        catch { }
      }
    }

    /// <summary>
    /// The new message is a fixed sentence, a CRLF, then the original message, and the original is
    /// kept as the InnerException so its stack trace survives.
    /// </summary>
    Exception FormatException(Exception originalException)
    {
      string msg = null;
      msg = string.Format(
        @"COSA encountered an error while validating conversion configurations.{0}{1}",
        "\r\n",
        originalException.Message);
      return new Exception(msg, originalException);
    }
    #endregion

    IDisplayer displayer;
  }
}
