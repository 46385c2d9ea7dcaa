/*
 * Builds authorization clients, each new one bound to an endpoint that the static constructor
 * reads from application settings before the type is first used.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;
using ElvaRia.Library.Api.Client.Interfaces;

namespace ElvaRia.Library.Api.Client
{
  public static class AuthorizationServiceClientFactory
  {
    private static string _defaultEndpoint;

    static AuthorizationServiceClientFactory()
    {
      _defaultEndpoint = Properties.Settings.Default.ElvaRiaAuthorizationEndpoint;
    }

    public static IAuthorizationClient CreateServiceClient(IServiceProvider parentProvider)
    {
      return new AuthorizationClient(parentProvider, _defaultEndpoint);
    }
  }
}
