/*
 * Tracks the local IPv4 address the cache should use, plus HTTP and secure ports that must be set
 * before they are read. A valid configured bind address always wins. Otherwise GetBestIpAddress
 * picks from Ethernet or Wi-Fi interfaces that have a gateway, preferring interfaces that are up
 * and wired. The constructor reads the bind address once and then sets CurrentIpAddress. Each
 * system address-change notification recomputes the address and raises OnIpAddressChange only when
 * the chosen address actually differs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using ElvaRia.LocalCache.Common.Config.Application;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Networking
{
    public class NetworkingService : INetworkingService
    {
        private readonly ILogger<NetworkingService> _logger;
        private readonly IApplicationConfiguration _applicationConfiguration;
        
        /// <summary>
        /// Fixed at construction. When it is non-null, GetBestIpAddress returns it on every call,
        /// so later network changes never alter CurrentIpAddress.
        /// </summary>
        private readonly IPAddress _boundIpAddress;
        
        public event IpAddressChangedEventHandler OnIpAddressChange;
        /// <summary>
        /// Null until assigned; the Port and SecurePort getters throw InvalidOperationException
        /// while their field is null.
        /// </summary>
        private ushort? _port;
        private ushort? _securePort;

        public NetworkingService(
            ILogger<NetworkingService> logger,
            IApplicationConfiguration applicationConfiguration)
        {
            _logger = logger;
            _applicationConfiguration = applicationConfiguration;
            NetworkChange.NetworkAddressChanged += NetworkChangeOnNetworkAddressChanged;
            
            // Must run before TrySetCurrentIpAddress, which reads _boundIpAddress through
            // GetBestIpAddress; both steps need _logger and _applicationConfiguration already
            // assigned.
            TryGetBoundIpAddress(out _boundIpAddress);
            TrySetCurrentIpAddress();
        }
        
        ~NetworkingService()
        {
            NetworkChange.NetworkAddressChanged -= NetworkChangeOnNetworkAddressChanged;
        }

        public ushort Port
        {
            get
            {
                if (_port.HasValue)
                {
                    return _port.Value;
                }

                throw new InvalidOperationException("Port has not been set");
            }
            set
            {
                _logger.LogDebug("Setting port: {Port}", value);
                _port = value;
            }
        }

        public ushort SecurePort
        {
            get
            {
                if (_securePort.HasValue)
                {
                    return _securePort.Value;
                }

                throw new InvalidOperationException("SecurePort has not been set");
            }
            set
            {
                _logger.LogDebug("Setting secure port: {SecurePort}", value);
                _securePort = value;
            }
        }
        
        public IPAddress CurrentIpAddress { get; private set; }

        /// <summary>
        /// Lazily yields Ethernet and Wi-Fi interfaces that have at least one gateway address;
        /// every other interface is logged at debug level and skipped. Filtering happens as the
        /// sequence is enumerated, so each enumeration queries the system again.
        /// </summary>
        private IEnumerable<NetworkInterface> GetInterfaces()
        {
            foreach (var iface in NetworkInterface.GetAllNetworkInterfaces())
            {
                switch (iface.NetworkInterfaceType)
                {
                    case NetworkInterfaceType.Ethernet:
                    case NetworkInterfaceType.Wireless80211:
                    {
                        if (!iface.GetIPProperties().GatewayAddresses
                            .Any())
                        {
                            LogInterface(iface, "Ignoring interface (No gateway): ", LogLevel.Debug);
                            continue;
                        }

                        // Looks good
                        yield return iface;
                        // Leaves the switch, not the loop, once enumeration resumes after the
                        // yield.
                        break;
                    }
                    default:
                        LogInterface(iface, "Ignoring interface (Wrong type): ", LogLevel.Debug);
                        break;
                }
            }
        }

        public IPAddress GetBestIpAddress()
        {
            if (_boundIpAddress != null)
            {
                _logger.LogInformation(
                    "Local Cache bound to IP: {IPAddress}. Using that", _boundIpAddress);
                return _boundIpAddress;
            }

            // Sorting booleans in descending order puts true first: interfaces that are up come
            // first, and among equal status Ethernet comes before Wi-Fi, with ties keeping the
            // order the system reported. Example: Wi-Fi up, Ethernet down, Ethernet up are ordered
            // Ethernet up, Wi-Fi up, Ethernet down.
            var interfaces = GetInterfaces()
                .OrderByDescending(i => i.OperationalStatus == OperationalStatus.Up)
                .ThenByDescending(i => i.NetworkInterfaceType == NetworkInterfaceType.Ethernet)
                .ToList();

            _logger.LogInformation("Interfaces found: {Count}", interfaces.Count);
            for (var i = 0; i < interfaces.Count; i++)
            {
                LogInterface(interfaces[i], $"{i}.", LogLevel.Information);
            }

            for (var i = 0; i < interfaces.Count; i++)
            {
                var properties = interfaces[i].GetIPProperties();
                if (properties == null)
                {
                    continue;
                }
                
                // Takes the interface's first unicast address that passes IsValidAddress; an
                // interface with no such address is skipped and the next one is tried.
                var primaryAddress = properties.UnicastAddresses
                        .Where(a => IsValidAddress(a.Address))
                        .FirstOrDefault()
                    ?.Address;

                if (primaryAddress != null)
                {
                    LogInterface(interfaces[i], $"Using IP from interface {i}.", LogLevel.Information);
                    return primaryAddress;
                }
            }

            _logger.LogWarning("No suitable IP address found");
            return null;
        }

        /// <summary>
        /// Picks the first configured bind address that passes IsValidAddress. If none does, it
        /// outputs null and returns false.
        /// </summary>
        private bool TryGetBoundIpAddress(out IPAddress ipAddress)
        {
            foreach (var address in _applicationConfiguration.BindAddresses)
            {
                if (IsValidAddress(address))
                {
                    ipAddress = address;
                    return true;
                }
            }

            ipAddress = null;
            return false;
        }
        
        private bool IsValidAddress(IPAddress ipAddress)
        {
            if (ipAddress == null)
            {
                return false;
            }
            
            if (ipAddress.AddressFamily != AddressFamily.InterNetwork)
            {
                return false;
            }
            if (ipAddress.Equals(IPAddress.None) || ipAddress.Equals(IPAddress.Any) || ipAddress.Equals(IPAddress.Broadcast))
            {
                _logger.LogDebug("Ignoring any/broadcast address {IpAddress}", ipAddress);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Subscribers are notified only when TrySetCurrentIpAddress reports a newly stored
        /// address, and that address is passed in the event args.
        /// </summary>
        private void NetworkChangeOnNetworkAddressChanged(object sender, EventArgs eventArgs)
        {
            if (!TrySetCurrentIpAddress())
            {
                return;
            }

            OnIpAddressChange?.Invoke(this, new IpAddressChangedEventArgs(CurrentIpAddress));
        }

        /// <summary>
        /// Writes the interface details at Debug or Information level; any other level logs
        /// nothing. The prefix becomes part of the message template, so braces in it would be read
        /// as placeholders.
        /// </summary>
        private void LogInterface(NetworkInterface iface, string prefix, LogLevel level)
        {
            var template = prefix + " {Name} - {Description} {Id} {InterfaceType} {Status}";

            switch (level)
            {
                case LogLevel.Debug:
                    _logger.LogDebug(template, iface.Name, iface.Description, iface.Id,
                        iface.NetworkInterfaceType, iface.OperationalStatus);
                    break;
                case LogLevel.Information:
                    _logger.LogInformation(template, iface.Name, iface.Description, iface.Id,
                        iface.NetworkInterfaceType, iface.OperationalStatus);
                    break;
            }
        }
        
        /// <summary>
        /// Returns true only when a non-null address differs from CurrentIpAddress and has been
        /// stored. When no address is found, the previous CurrentIpAddress is kept rather than
        /// cleared. The first successful call always stores one, since CurrentIpAddress starts
        /// null.
        /// </summary>
        private bool TrySetCurrentIpAddress()
        {
            var address = GetBestIpAddress();

            if (address == null)
            {
                return false;
            }

            if (CurrentIpAddress != null && address.Equals(CurrentIpAddress))
            {
                // Ignore duplicate configuration calls
                _logger.LogDebug("Ignore ip change. Same address");
                return false;
            }

            _logger.LogInformation("IP Address changed: {Address}", address);
            CurrentIpAddress = address;
            return true;
        }

    }
}
