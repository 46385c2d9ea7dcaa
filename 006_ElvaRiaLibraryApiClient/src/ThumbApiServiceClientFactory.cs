/*
 * Creates thumbnail API clients; each call returns a new proxy client bound to a host endpoint
 * that is read once from application settings when the type is first used.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;

namespace ElvaRia.Library.Api.Client
{
  public static class ThumbApiServiceClientFactory
  {
    #region Fields

    private static string defaultHostEndpoint;

    #endregion Fields

    #region Constructors

    static ThumbApiServiceClientFactory() {
      // Changing the setting later in the process does not reach this field.
      defaultHostEndpoint = Properties.Settings.Default.ThumbApiServiceHostUri;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Creates the service client.
    /// </summary>
    /// <param name="parentProvider">The parent provider.</param>
    /// <returns>
    /// IThumbApiClient
    /// </returns>
    public static IThumbApiClient CreateServiceClient(IServiceProvider parentProvider)
    {
        return new ThumbApiServiceProxyClient(parentProvider, defaultHostEndpoint);
    }

    #endregion
  }
}
