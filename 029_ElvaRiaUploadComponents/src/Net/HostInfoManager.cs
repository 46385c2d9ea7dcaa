/*
 * Builds http URLs from a host and port, and picks a local address for the default local host URL.
 */
using System;
using System.Linq;
using System.Net;

namespace ElvaRia.Upload.Components.Net
{
    public class HostInfoManager
    {
        public static string GetHostUrl(string hostNameOrAddress, int port)
        {
            return string.Format("{0}{1}{2}:{3}", Uri.UriSchemeHttp, Uri.SchemeDelimiter, hostNameOrAddress, port);
        }

        public static string GetDefaultLocalHostUrl()
        {
            // Takes the first IPv4 address, or the loopback address if the host has none.
            var ipv4Address = (Dns.GetHostEntry(Dns.GetHostName()).AddressList.
                    FirstOrDefault(a => a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork) ?? IPAddress.Loopback).ToString();
            const int ipv4HostPort = 9053;
            return GetHostUrl(ipv4Address, ipv4HostPort);
        }

        /// <summary>
        /// Returns the address at the given index of the local host's DNS address list. That list
        /// can mix IPv4 and IPv6 entries, so an index is not tied to one family. Negative indexes
        /// and indexes past the end throw.
        /// </summary>
        private static IPAddress GetHostServerIPAddress(int nicNumber)
        {
            if (nicNumber < 0)
            {
                throw new ArgumentOutOfRangeException(string.Format("{0} is not a valid NIC number.", nicNumber));
            }
            var hostEntry = Dns.GetHostEntry(Dns.GetHostName()); // as local host name
            if (hostEntry.AddressList.Length <= nicNumber)
            {
                throw new Exception(string.Format("NIC Number {0} doesn't exist in host {1}.", nicNumber, hostEntry));
            }
            return hostEntry.AddressList[nicNumber];
        }
    }
}
