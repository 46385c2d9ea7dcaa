// The LocalCache API part of the LocalCache cloud stand-in (015's LocalCacheApiClient): POST /v1/devices registers
// a device {DeviceName} and answers it with a new device token; POST /v1/devices/{token}/errors, /alerts and
// /version record what was posted for that device (404 for a token this stand-in did not issue); GET /v1/ping
// answers "pong". The device calls need a bearer token issued by the auth part (401 otherwise). Tests read
// Devices and ApiRequests.
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElvaRia.Stubs.LocalCacheCloud
{
    public partial class LocalCacheCloudServer
    {
        public class CloudDevice
        {
            public ulong DeviceId { get; set; }
            public string DeviceName { get; set; }
            public string Token { get; set; }
            public ulong CustomerId { get; set; }
            public DateTime DateCreated { get; set; }
            public DateTime DateModified { get; set; }
            public bool Deleted { get; set; }
            [JsonIgnore] public ConcurrentQueue<JObject> Errors { get; } = new ConcurrentQueue<JObject>();
            [JsonIgnore] public ConcurrentQueue<JObject> Alerts { get; } = new ConcurrentQueue<JObject>();
            [JsonIgnore] public string Version { get; set; }
        }

        public class ApiRequest
        {
            public string Key { get; set; }
            public string Authorization { get; set; }
            public string Body { get; set; }
        }

        private long _lastDeviceId;

        /// <summary>Registered devices by device token.</summary>
        public ConcurrentDictionary<string, CloudDevice> Devices { get; } = new ConcurrentDictionary<string, CloudDevice>();

        /// <summary>Each call of the LocalCache API ("METHOD /path", Authorization header, body), in order.</summary>
        public ConcurrentQueue<ApiRequest> ApiRequests { get; } = new ConcurrentQueue<ApiRequest>();

        /// <summary>Customer that new devices are registered to.</summary>
        public ulong CustomerId { get; set; } = 1;

        /// <summary>Registers a device as POST /v1/devices does and returns it.</summary>
        public CloudDevice RegisterDevice(string name)
        {
            var now = DateTime.UtcNow;
            var device = new CloudDevice
            {
                DeviceId = (ulong)Interlocked.Increment(ref _lastDeviceId), DeviceName = name, Token = "dt-" + Guid.NewGuid().ToString("N"),
                CustomerId = CustomerId, DateCreated = now, DateModified = now
            };
            Devices[device.Token] = device;
            DeviceTokens[device.Token] = name; // the command hub knows the device too
            var path = "/v1/devices/" + device.Token;
            Map("POST", path + "/errors", c => DeviceCall(c, body => Add(device.Errors, body)));
            Map("POST", path + "/alerts", c => DeviceCall(c, body => Add(device.Alerts, body)));
            Map("POST", path + "/version", c => DeviceCall(c, body => device.Version = (string)JObject.Parse(body)["version"]));
            return device;
        }

        partial void MapApi()
        {
            Map("GET", "/v1/ping", c => Reply(c, 200, "text/plain", "pong"));
            Map("POST", "/v1/devices", c =>
            {
                var body = Authorized(c);
                if (body == null)
                    return;
                var name = (string)JObject.Parse(body)["DeviceName"];
                if (string.IsNullOrWhiteSpace(name))
                    ReplyJson(c, 400, new { error = "DeviceName is required" });
                else
                    ReplyJson(c, 200, RegisterDevice(name));
            });
        }

        private void DeviceCall(HttpListenerContext context, Action<string> record)
        {
            var body = Authorized(context);
            if (body == null)
                return;
            record(body);
            Reply(context, 200, "text/plain", "");
        }

        /// <summary>Records the call and returns its body, or answers 401 and returns null without a valid bearer token.</summary>
        private string Authorized(HttpListenerContext context)
        {
            var authorization = context.Request.Headers["Authorization"];
            var body = ReadBody(context);
            ApiRequests.Enqueue(new ApiRequest { Key = context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath, Authorization = authorization, Body = body });
            if (authorization == null || !authorization.StartsWith("Bearer ") || !IsAccessTokenValid(authorization.Substring(7)))
            {
                ReplyJson(context, 401, new { error = "invalid_token" });
                return null;
            }
            return body;
        }

        private static void Add(ConcurrentQueue<JObject> records, string body)
        {
            foreach (var item in JArray.Parse(body))
                records.Enqueue((JObject)item);
        }
    }
}
