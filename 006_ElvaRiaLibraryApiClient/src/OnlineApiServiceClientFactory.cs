/*
 * Creates online API clients; the host endpoint is read once from application settings on first
 * use of the type, and each call returns a new proxy client bound to it.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;


namespace ElvaRia.Library.Api.Client
{
  public static class OnlineApiServiceClientFactory
  {
    #region Fields

    private static string defaultHostEndpoint;

    #endregion Fields

    #region Constructors

    static OnlineApiServiceClientFactory() {
      // Later changes to the setting are not seen while the process runs.
      defaultHostEndpoint = Properties.Settings.Default.OnlineApiServiceHostUri;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Creates the service client.
    /// </summary>
    /// <param name="parentProvider">The parent provider.</param>
    /// <returns>
    /// IOnlineApiClient
    /// </returns>
    public static IOnlineApiClient CreateServiceClient(IServiceProvider parentProvider)
    {
        return new OnlineApiServiceProxyClient(parentProvider, defaultHostEndpoint);
    }

    #endregion
  }
}
