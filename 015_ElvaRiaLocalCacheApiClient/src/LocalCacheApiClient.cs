/*
 * Implements the API contract on top of BaseApiClient. Each call checks its arguments, gets a
 * bearer token from the auth provider, builds a request under v1/devices, attaches the body and
 * runs it. Registration and version reports use GetToken, while error and alert reports use
 * GetPublicToken, and Ping sends no token. A non-200 reply makes the report methods throw, makes
 * registration return null and makes Ping return false. The base class owns the single REST
 * client, so disposing this object disposes that client.
 */
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.ApiClient.Models.Primitives;
using ElvaRia.LocalCache.ApiClient.Primitives;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Device;
using Microsoft.Extensions.Logging;
using RestSharp.Portable;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Proxy;

namespace ElvaRia.LocalCache.ApiClient
{
    public class LocalCacheApiClient : BaseApiClient, ILocalCacheApiClient
    {
        private readonly IAuthProvider _authProvider;
        private readonly ILogger<LocalCacheApiClient> _logger;

        /// <summary>
        /// The endpoint and proxy provider go to the base constructor, which builds the one REST
        /// client that every call here shares.
        /// </summary>
        public LocalCacheApiClient(
            IAuthProvider authProvider,
            IProxyProvider proxyProvider,
            ILogger<LocalCacheApiClient> logger,
            string endpoint) : base(endpoint, proxyProvider)
        {
            _authProvider = authProvider;
            _logger = logger;
        }

        public async Task<DeviceViewModel> RegisterDevice(BaseDevice device)
        {
            // A null device also fails here, because device?.DeviceName yields null. Blank or
            // whitespace-only names are rejected before any token is requested.
            if (string.IsNullOrWhiteSpace(device?.DeviceName))
            {
                throw new ArgumentNullException(nameof(device.DeviceName));
            }

            // The auth provider is asked for a token on every call, and this class keeps none
            // between calls.
            var authToken = await _authProvider.GetToken().ConfigureAwait(false);

            var request = CreateRequest("v1/devices", Method.POST, authToken);
            request.AddBody(device);

            // Returns null rather than throwing when there is no response or the status is not
            // 200.
            return await ExecuteTaskAsync<DeviceViewModel>(request).ConfigureAwait(false);
        }

        public async Task<bool> ReportDeviceErrors(Device device, IEnumerable<DeviceError> errors)
        {
            if (device == null)
            {
                throw new ArgumentNullException(nameof(device));
            }
            if (errors == null)
            {
                throw new ArgumentNullException(nameof(errors));
            }

            // Errors and alerts authenticate with GetPublicToken, not the GetToken used by
            // registration.
            var authToken = await _authProvider.GetPublicToken().ConfigureAwait(false);
            // The device token forms the path segment. For example, DeviceToken "abc" gives
            // v1/devices/abc/errors.
            var request =
                CreateRequest($"v1/devices/{device.DeviceToken}/errors", Method.POST, authToken);
            request.AddBody(errors);

            // Yields true on 200. Any other outcome makes ExecuteTaskAsync throw with the response
            // content as its message, so false is never returned here.
            return await ExecuteTaskAsync(request).ConfigureAwait(false);
        }

        public async Task<bool> ReportAlerts(Device device, IEnumerable<DeviceAlert> alerts)
        {
            if (device == null)
            {
                throw new ArgumentNullException(nameof(device));
            }
            if (alerts == null)
            {
                throw new ArgumentNullException(nameof(alerts));
            }

            var authToken = await _authProvider.GetPublicToken().ConfigureAwait(false);
            var request =
                CreateRequest($"v1/devices/{device.DeviceToken}/alerts", Method.POST, authToken);
            request.AddBody(alerts);

            return await ExecuteTaskAsync(request).ConfigureAwait(false);
        }

        public async Task<bool> Ping()
        {
            // No token is passed, so CreateRequest adds no Authorization header.
            var request = CreateRequest("/v1/ping", Method.GET);

            try
            {
                // ExecuteRawAsync does not judge the status, so both the code and the body are
                // checked here.
                var response = await ExecuteRawAsync(request).ConfigureAwait(false);
                if (response.code != HttpStatusCode.OK)
                {
                    return false;
                }

                // Only an exact, case-sensitive match counts. "Pong" or "pong" with a trailing
                // newline gives false.
                return response.content == "pong";
            }
            catch (Exception exception)
            {
                // Transport errors and any other exception are logged as a warning and turned into
                // false, so Ping itself never throws.
                _logger.LogWarning(exception, $"Failed to ping Local Cache API");
                return false;
            }
        }

        public async Task<bool> ReportCurrentVersion(Device device, string versionNumber)
        {
            if (device == null)
            {
                throw new ArgumentNullException(nameof(device));
            }
            if (string.IsNullOrWhiteSpace(versionNumber))
            {
                throw new ArgumentNullException(nameof(versionNumber));
            }

            var authToken = await _authProvider.GetToken().ConfigureAwait(false);
            var request =
                CreateRequest($"v1/devices/{device.DeviceToken}/version", Method.POST, authToken);
            // The body is an anonymous object with one property, version. For example,
            // versionNumber "2.1.0" sends version set to "2.1.0".
            request.AddBody(new
            {
                version = versionNumber
            });

            return await ExecuteTaskAsync(request).ConfigureAwait(false);
        }
    }
}
