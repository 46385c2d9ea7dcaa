using System;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

namespace ElvaRia.Upload.Forms.ServerConnection.Controllers
{
    /// <summary>
    /// Format checks of the server address (an IPv4 address in dotted form, as the querier
    /// connects over IPv4) and of the server name (a host name: labels of letters, digits and
    /// hyphens, separated by dots).
    /// </summary>
    internal static class DataUtil
    {
        private static readonly Regex ServerNamePattern = new Regex(
            @"^(?=.{1,253}$)[A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?(\.[A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?)*$");

        /// <summary>
        /// The IPv4 address written in the text ("192.168.0.10"), or null when it is not one.
        /// </summary>
        public static IPAddress GetIPAddress(string serverAddress)
        {
            if (string.IsNullOrEmpty(serverAddress))
                return null;
            var text = serverAddress.Trim();
            if (text.Split('.').Length != 4)
                return null;
            IPAddress address;
            if (!IPAddress.TryParse(text, out address) || address.AddressFamily != AddressFamily.InterNetwork)
                return null;
            return address;
        }

        public static bool IsServerAddressValid(string serverAddress)
        {
            return GetIPAddress(serverAddress) != null;
        }

        /// <summary>
        /// A name that is itself an address ("10.0.0.1") is not a server name.
        /// </summary>
        public static bool IsServerNameValid(string serverName)
        {
            if (string.IsNullOrEmpty(serverName))
                return false;
            IPAddress address;
            if (IPAddress.TryParse(serverName, out address))
                return false;
            return ServerNamePattern.IsMatch(serverName);
        }
    }
}
