using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Management;

namespace ElvaRia.Components.WMI
{
    /// <summary>
    /// Wraps one WMI Win32_NetworkAdapterConfiguration instance. The constructor is private, so
    /// instances come only from CreateInstanceBy. Every property and method goes through theObj, so
    /// an instance whose adapter was not found fails on first use with a NullReferenceException.
    /// </summary>
    public class Win32_NetworkAdapterConfiguration : Component
    {
        // theObj contains the WMI object
        private ManagementObject theObj;

        // private constructor
        private Win32_NetworkAdapterConfiguration(string name)
        {
            // Enumerates every configuration instance on the local machine. Nothing stops the loop
            // early, so with duplicate descriptions the last matching adapter in enumeration order
            // wins. If none matches, theObj stays null.
            System.Management.ManagementClass oMClass = new ManagementClass(CreatedClassPath);
            ManagementObjectCollection moc = oMClass.GetInstances();
            bool enabled;
            foreach (ManagementObject mo in moc)
            {
                // Unboxing throws if WMI reports IPEnabled as null. The same cast pattern in
                // GetIpEnabledDeviceNames behaves the same way.
                enabled = (bool)mo["ipEnabled"];

                // Only IP-enabled adapters can match, and the description must equal name exactly
                // (ordinal, case-sensitive). A null Description on an IP-enabled adapter makes
                // this call throw. Because of the && short-circuit, a disabled adapter's
                // description is never read.
                if (enabled && ((string)mo["Description"]).Equals(name))
                    this.theObj = mo;
            }
        }

        // Private methods to invoke the WMI methods

        // Method without parameters

        private uint InvokeMethod(string methodName)
        {
            // A null result is mapped to 0 below. A caller therefore cannot tell "no output
            // object" apart from a method that returned 0.
            ManagementBaseObject outParams = this.theObj.InvokeMethod(methodName, null, null);
            if (outParams != null)
                return Convert.ToUInt32(outParams.Properties["ReturnValue"].Value);
            else
                return Convert.ToUInt32(0);
        }
        // Method with input params
        private uint InvokeMethod(string methodName, ManagementBaseObject inputParameter)
        {
            // Unlike the parameterless overload, there is no null check here. A null result throws
            // instead of returning 0.
            ManagementBaseObject outParams = this.theObj.InvokeMethod(methodName, inputParameter, null);
            return Convert.ToUInt32(outParams.Properties["ReturnValue"].Value);
        }

        // properties 
        public bool ArpAlwaysSourceRoute
        {
            // All property getters read the values captured when GetInstances enumerated this
            // instance. Nothing here calls Get() to refresh them, so they keep showing the old
            // values after any of the Set or Enable methods changes the adapter. Value-typed
            // getters unbox the raw value and throw if WMI reports the property as null. String
            // and array getters return null in that case.
            get { return (bool)this.theObj["ArpAlwaysSourceRoute"]; }
        }
        public bool ArpUseEtherSNAP
        {
            get { return (bool)this.theObj["ArpUseEtherSNAP"]; }
        }
        public string Caption
        {
            get { return (string)this.theObj["Caption"]; }
        }
        public string DatabasePath
        {
            get { return (string)this.theObj["DatabasePath"]; }
        }
        public bool DeadGWDetectEnabled
        {
            get { return (bool)this.theObj["DeadGWDetectEnabled"]; }
        }
        public string[] DefaultIPGateway
        {
            get { return (string[])this.theObj["DefaultIPGateway"]; }
        }
        public UInt16 DefaultTOS
        {
            get { return (UInt16)this.theObj["DefaultTOS"]; }
        }
        public UInt16 DefaultTTL
        {
            get { return (UInt16)this.theObj["DefaultTTL"]; }
        }
        public string Description
        {
            get { return (string)this.theObj["Description"]; }
        }
        public bool DHCPEnabled
        {
            get { return (bool)this.theObj["DHCPEnabled"]; }
        }
        public DateTime DHCPLeaseExpires
        {
            // WMI reports dates as DMTF datetime strings, converted here to DateTime.
            get { return ManagementDateTimeConverter.ToDateTime((string)this.theObj["DHCPLeaseExpires"]); }
        }
        public DateTime DHCPLeaseObtained
        {
            get { return ManagementDateTimeConverter.ToDateTime((string)this.theObj["DHCPLeaseObtained"]); }
        }

        public string DHCPServer
        {
            get { return (string)this.theObj["DHCPServer"]; }
        }
        public string DNSDomain
        {
            get { return (string)this.theObj["DNSDomain"]; }
        }
        public string[] DNSDomainSuffixSearchOrder
        {
            get { return (string[])this.theObj["DNSDomainSuffixSearchOrder"]; }
        }
        public bool DNSEnabledForWINSResolution
        {
            get { return (bool)this.theObj["DNSEnabledForWINSResolution"]; }
        }
        public string DNSHostName
        {
            get { return (string)this.theObj["DNSHostName"]; }
        }
        public string[] DNSServerSearchOrder
        {
            get { return (string[])this.theObj["DNSServerSearchOrder"]; }
        }
        public bool DomainDNSRegistrationEnabled
        {
            get { return (bool)this.theObj["DomainDNSRegistrationEnabled"]; }
        }
        public UInt32 ForwardBufferMemory
        {
            get { return (UInt32)this.theObj["ForwardBufferMemory"]; }
        }
        public bool FullDNSRegistrationEnabled
        {
            get { return (bool)this.theObj["FullDNSRegistrationEnabled"]; }
        }
        public UInt16[] GatewayCostMetric
        {
            get { return (UInt16[])this.theObj["GatewayCostMetric"]; }
        }
        public UInt16 IGMPLevel
        {
            get { return (UInt16)this.theObj["IGMPLevel"]; }
        }
        public UInt32 Index
        {
            get { return (UInt32)this.theObj["Index"]; }
        }
        public UInt32 InterfaceIndex
        {
            get { return (UInt32)this.theObj["InterfaceIndex"]; }
        }
        public string[] IPAddress
        {
            get { return (string[])this.theObj["IPAddress"]; }
        }
        public UInt32 IPConnectionMetric
        {
            get { return (UInt32)this.theObj["IPConnectionMetric"]; }
        }
        public bool IPEnabled
        {
            get { return (bool)this.theObj["IPEnabled"]; }
        }
        public bool IPFilterSecurityEnabled
        {
            get { return (bool)this.theObj["IPFilterSecurityEnabled"]; }
        }
        public bool IPPortSecurityEnabled
        {
            get { return (bool)this.theObj["IPPortSecurityEnabled"]; }
        }
        public string[] IPSecPermitIPProtocols
        {
            get { return (string[])this.theObj["IPSecPermitIPProtocols"]; }
        }
        public string[] IPSecPermitTCPPorts
        {
            get { return (string[])this.theObj["IPSecPermitTCPPorts"]; }
        }
        public string[] IPSecPermitUDPPorts
        {
            get { return (string[])this.theObj["IPSecPermitUDPPorts"]; }
        }
        public string[] IPSubnet
        {
            get { return (string[])this.theObj["IPSubnet"]; }
        }
        public bool IPUseZeroBroadcast
        {
            get { return (bool)this.theObj["IPUseZeroBroadcast"]; }
        }
        public string IPXAddress
        {
            get { return (string)this.theObj["IPXAddress"]; }
        }
        public bool IPXEnabled
        {
            get { return (bool)this.theObj["IPXEnabled"]; }
        }
        public UInt32[] IPXFrameType
        {
            get { return (UInt32[])this.theObj["IPXFrameType"]; }
        }
        public UInt32 IPXMediaType
        {
            get { return (UInt32)this.theObj["IPXMediaType"]; }
        }
        public string[] IPXNetworkNumber
        {
            get { return (string[])this.theObj["IPXNetworkNumber"]; }
        }
        public string IPXVirtualNetNumber
        {
            get { return (string)this.theObj["IPXVirtualNetNumber"]; }
        }
        public UInt32 KeepAliveInterval
        {
            get { return (UInt32)this.theObj["KeepAliveInterval"]; }
        }
        public UInt32 KeepAliveTime
        {
            get { return (UInt32)this.theObj["KeepAliveTime"]; }
        }
        public string MACAddress
        {
            get { return (string)this.theObj["MACAddress"]; }
        }
        public UInt32 MTU
        {
            get { return (UInt32)this.theObj["MTU"]; }
        }
        public UInt32 NumForwardPackets
        {
            get { return (UInt32)this.theObj["NumForwardPackets"]; }
        }
        public bool PMTUBHDetectEnabled
        {
            get { return (bool)this.theObj["PMTUBHDetectEnabled"]; }
        }
        public bool PMTUDiscoveryEnabled
        {
            get { return (bool)this.theObj["PMTUDiscoveryEnabled"]; }
        }
        public string ServiceName
        {
            get { return (string)this.theObj["ServiceName"]; }
        }
        public string SettingID
        {
            get { return (string)this.theObj["SettingID"]; }
        }
        public UInt32 TcpipNetbiosOptions
        {
            get { return (UInt32)this.theObj["TcpipNetbiosOptions"]; }
        }
        public UInt32 TcpMaxConnectRetransmissions
        {
            get { return (UInt32)this.theObj["TcpMaxConnectRetransmissions"]; }
        }
        public UInt32 TcpMaxDataRetransmissions
        {
            get { return (UInt32)this.theObj["TcpMaxDataRetransmissions"]; }
        }
        public UInt32 TcpNumConnections
        {
            get { return (UInt32)this.theObj["TcpNumConnections"]; }
        }
        public bool TcpUseRFC1122UrgentPointer
        {
            get { return (bool)this.theObj["TcpUseRFC1122UrgentPointer"]; }
        }
        public UInt16 TcpWindowSize
        {
            get { return (UInt16)this.theObj["TcpWindowSize"]; }
        }
        public bool WINSEnableLMHostsLookup
        {
            get { return (bool)this.theObj["WINSEnableLMHostsLookup"]; }
        }
        public string WINSHostLookupFile
        {
            get { return (string)this.theObj["WINSHostLookupFile"]; }
        }
        public string WINSPrimaryServer
        {
            get { return (string)this.theObj["WINSPrimaryServer"]; }
        }
        public string WINSScopeID
        {
            get { return (string)this.theObj["WINSScopeID"]; }
        }
        public string WINSSecondaryServer
        {
            get { return (string)this.theObj["WINSSecondaryServer"]; }
        }

        // methods 

        public UInt32 DisableIPSec()
        {
            // This call is made directly rather than through InvokeMethod(string). A null result
            // is therefore not mapped to 0 and throws on the Properties access.
            ManagementBaseObject outParams = this.theObj.InvokeMethod("DisableIPSec", null, null);
            return Convert.ToUInt32(outParams.Properties["ReturnValue"].Value);
        }

        public UInt32 EnableDHCP()
        {
            // Goes through the parameterless overload, so a null output object comes back as 0.
            return this.InvokeMethod("EnableDHCP");
        }

        /// <summary>
        /// All four values are always written, including nulls. A null argument is sent as a null
        /// parameter rather than being left out.
        /// </summary>
        public UInt32 EnableDNS(string DNSHostName, string DNSDomain, string[] DNSServerSearchOrder, string[] DNSDomainSuffixSearchOrder)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("EnableDNS");
            // Set the values of the input parameters
            inParams["DNSHostName"] = DNSHostName;
            inParams["DNSDomain"] = DNSDomain;
            inParams["DNSServerSearchOrder"] = DNSServerSearchOrder;
            inParams["DNSDomainSuffixSearchOrder"] = DNSDomainSuffixSearchOrder;
            // Each call builds a fresh input object from GetMethodParameters, so nothing carries
            // over between calls. The result is WMI's ReturnValue, which the caller has to
            // inspect; a failing call is reported here only through that code, not as an
            // exception.
            return InvokeMethod("EnableDNS", inParams);
        }

        public UInt32 EnableIPFilterSec(bool IPFilterSecurityEnabled)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("EnableIPFilterSec");
            // Set the values of the input parameters
            inParams["IPFilterSecurityEnabled"] = IPFilterSecurityEnabled;
            return InvokeMethod("EnableIPFilterSec", inParams);
        }

        public UInt32 EnableIPSec(string[] IPSecPermitTCPPorts, string[] IPSecPermitUDPPorts, string[] IPSecPermitIPProtocols)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("EnableIPSec");
            // Set the values of the input parameters
            inParams["IPSecPermitTCPPorts"] = IPSecPermitTCPPorts;
            inParams["IPSecPermitUDPPorts"] = IPSecPermitUDPPorts;
            inParams["IPSecPermitIPProtocols"] = IPSecPermitIPProtocols;
            return InvokeMethod("EnableIPSec", inParams);
        }

        /// <summary>
        /// IPAddress and SubnetMask are passed unchanged. Their lengths are not compared here, so
        /// any pairing by position is left for WMI to check.
        /// </summary>
        public UInt32 EnableStatic(string[] IPAddress, string[] SubnetMask)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("EnableStatic");
            // Set the values of the input parameters
            inParams["IPAddress"] = IPAddress;
            // The WMI parameter is named SubnetMask, while the matching read-only property on this
            // class is IPSubnet.
            inParams["SubnetMask"] = SubnetMask;
            return InvokeMethod("EnableStatic", inParams);
        }

        public UInt32 EnableWINS(bool DNSEnabledForWINSResolution, bool WINSEnableLMHostsLookup, string WINSHostLookupFile, string WINSScopeID)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("EnableWINS");
            // Set the values of the input parameters
            inParams["DNSEnabledForWINSResolution"] = DNSEnabledForWINSResolution;
            inParams["WINSEnableLMHostsLookup"] = WINSEnableLMHostsLookup;
            inParams["WINSHostLookupFile"] = WINSHostLookupFile;
            inParams["WINSScopeID"] = WINSScopeID;
            return InvokeMethod("EnableWINS", inParams);
        }

        public UInt32 ReleaseDHCPLease()
        {
            // Like EnableDHCP, this and the other parameterless calls below return 0 when WMI
            // produces no output object.
            return InvokeMethod("ReleaseDHCPLease");
        }

        public UInt32 ReleaseDHCPLeaseAll()
        {
            return InvokeMethod("ReleaseDHCPLeaseAll");
        }

        public UInt32 RenewDHCPLease()
        {
            return InvokeMethod("RenewDHCPLease");
        }

        public UInt32 RenewDHCPLeaseAll()
        {
            return InvokeMethod("RenewDHCPLeaseAll");
        }

        public UInt32 SetArpAlwaysSourceRoute(bool ArpAlwaysSourceRoute)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetArpAlwaysSourceRoute");
            // Set the values of the input parameters
            inParams["ArpAlwaysSourceRoute"] = ArpAlwaysSourceRoute;
            return InvokeMethod("SetArpAlwaysSourceRoute", inParams);
        }

        public UInt32 SetArpUseEtherSNAP(bool ArpUseEtherSNAP)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetArpUseEtherSNAP");
            // Set the values of the input parameters
            inParams["ArpUseEtherSNAP"] = ArpUseEtherSNAP;
            return InvokeMethod("SetArpUseEtherSNAP", inParams);
        }

        public UInt32 SetDatabasePath(string DatabasePath)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDatabasePath");
            // Set the values of the input parameters
            inParams["DatabasePath"] = DatabasePath;
            return InvokeMethod("SetDatabasePath", inParams);
        }

        public UInt32 SetDeadGWDetect(bool DeadGWDetectEnabled)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDeadGWDetect");
            // Set the values of the input parameters
            inParams["DeadGWDetectEnabled"] = DeadGWDetectEnabled;
            return InvokeMethod("SetDeadGWDetect", inParams);
        }

        public UInt32 SetDefaultTOS(UInt16 DefaultTOS)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDefaultTOS");
            // Set the values of the input parameters
            inParams["DefaultTOS"] = DefaultTOS;
            return InvokeMethod("SetDefaultTOS", inParams);
        }

        public UInt32 SetDefaultTTL(UInt16 DefaultTTL)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDefaultTTL");
            // Set the values of the input parameters
            inParams["DefaultTTL"] = DefaultTTL;
            return InvokeMethod("SetDefaultTTL", inParams);
        }

        public UInt32 SetDNSDomain(string DNSDomain)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDNSDomain");
            // Set the values of the input parameters
            inParams["DNSDomain"] = DNSDomain;
            return InvokeMethod("SetDNSDomain", inParams);
        }

        public UInt32 SetDNSServerSearchOrder(string[] DNSServerSearchOrder)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDNSServerSearchOrder");
            // Set the values of the input parameters
            inParams["DNSServerSearchOrder"] = DNSServerSearchOrder;
            return InvokeMethod("SetDNSServerSearchOrder", inParams);
        }

        public UInt32 SetDNSSuffixSearchOrder(string[] DNSDomainSuffixSearchOrder)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDNSSuffixSearchOrder");
            // Set the values of the input parameters
            inParams["DNSDomainSuffixSearchOrder"] = DNSDomainSuffixSearchOrder;
            return InvokeMethod("SetDNSSuffixSearchOrder", inParams);
        }

        public UInt32 SetDynamicDNSRegistration(bool FullDNSRegistrationEnabled, bool DomainDNSRegistrationEnabled)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetDynamicDNSRegistration");
            // Set the values of the input parameters
            inParams["FullDNSRegistrationEnabled"] = FullDNSRegistrationEnabled;
            inParams["DomainDNSRegistrationEnabled"] = DomainDNSRegistrationEnabled;
            return InvokeMethod("SetDynamicDNSRegistration", inParams);
        }

        public UInt32 SetForwardBufferMemory(UInt16 ForwardBufferMemory)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetForwardBufferMemory");
            // Set the values of the input parameters
            inParams["ForwardBufferMemory"] = ForwardBufferMemory;
            return InvokeMethod("SetForwardBufferMemory", inParams);
        }

        /// <summary>
        /// DefaultIPGateway and GatewayCostMetric are forwarded unchanged. Lengths are not checked
        /// against each other here, so a metric belongs to a gateway only by position.
        /// </summary>
        public UInt32 SetGateways(string[] DefaultIPGateway, UInt16[] GatewayCostMetric)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetGateways");
            // Set the values of the input parameters
            inParams["DefaultIPGateway"] = DefaultIPGateway;
            inParams["GatewayCostMetric"] = GatewayCostMetric;
            return InvokeMethod("SetGateways", inParams);
        }

        public UInt32 SetIGMPLevel(UInt16 IGMPLevel)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetIGMPLevel");
            // Set the values of the input parameters
            inParams["IGMPLevel"] = IGMPLevel;
            return InvokeMethod("SetIGMPLevel", inParams);
        }

        public UInt32 SetIPConnectionMetric(UInt32 IPConnectionMetric)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetIPConnectionMetric");
            // Set the values of the input parameters
            inParams["IPConnectionMetric"] = IPConnectionMetric;
            return InvokeMethod("SetIPConnectionMetric", inParams);
        }

        public UInt32 SetIPUseZeroBroadcast(bool IPUseZeroBroadcast)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetIPUseZeroBroadcast");
            // Set the values of the input parameters
            inParams["IPUseZeroBroadcast"] = IPUseZeroBroadcast;
            return InvokeMethod("SetIPUseZeroBroadcast", inParams);
        }

        /// <summary>
        /// IPXNetworkNumber and IPXFrameType are forwarded as two separate arrays. Pairing by index
        /// is not enforced here.
        /// </summary>
        public UInt32 SetIPXFrameTypeNetworkPairs(string[] IPXNetworkNumber, UInt32[] IPXFrameType)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetIPXFrameTypeNetworkPairs");
            // Set the values of the input parameters
            inParams["IPXNetworkNumber"] = IPXNetworkNumber;
            inParams["IPXFrameType"] = IPXFrameType;
            return InvokeMethod("SetIPXFrameTypeNetworkPairs", inParams);
        }

        public UInt32 SetIPXVirtualNetworkNumber(string IPXVirtualNetNumber)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetIPXVirtualNetworkNumber");
            // Set the values of the input parameters
            inParams["IPXVirtualNetNumber"] = IPXVirtualNetNumber;
            return InvokeMethod("SetIPXVirtualNetworkNumber", inParams);
        }

        public UInt32 SetKeepAliveInterval(UInt32 KeepAliveInterval)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetKeepAliveInterval");
            // Set the values of the input parameters
            inParams["KeepAliveInterval"] = KeepAliveInterval;
            return InvokeMethod("SetKeepAliveInterval", inParams);
        }

        public UInt32 SetKeepAliveTime(UInt32 KeepAliveTime)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetKeepAliveTime");
            // Set the values of the input parameters
            inParams["KeepAliveTime"] = KeepAliveTime;
            return InvokeMethod("SetKeepAliveTime", inParams);
        }

        public UInt32 SetMTU(UInt32 MTU)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetMTU");
            // Set the values of the input parameters
            inParams["MTU"] = MTU;
            return InvokeMethod("SetMTU", inParams);
        }

        public UInt32 SetNumForwardPackets(UInt32 NumForwardPackets)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetNumForwardPackets");
            // Set the values of the input parameters
            inParams["NumForwardPackets"] = NumForwardPackets;
            return InvokeMethod("SetNumForwardPackets", inParams);
        }

        public UInt32 SetPMTUBHDetect(bool PMTUBHDetectEnabled)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetPMTUBHDetect");
            // Set the values of the input parameters
            inParams["PMTUBHDetectEnabled"] = PMTUBHDetectEnabled;
            return InvokeMethod("SetPMTUBHDetect", inParams);
        }

        public UInt32 SetPMTUDiscovery(bool PMTUDiscoveryEnabled)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetPMTUDiscovery");
            // Set the values of the input parameters
            inParams["PMTUDiscoveryEnabled"] = PMTUDiscoveryEnabled;
            return InvokeMethod("SetPMTUDiscovery", inParams);
        }

        public UInt32 SetTcpipNetbios(UInt32 TcpipNetbiosOptions)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpipNetbios");
            // Set the values of the input parameters
            inParams["TcpipNetbiosOptions"] = TcpipNetbiosOptions;
            return InvokeMethod("SetTcpipNetbios", inParams);
        }

        public UInt32 SetTcpMaxConnectRetransmissions(UInt32 TcpMaxConnectRetransmissions)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpMaxConnectRetransmissions");
            // Set the values of the input parameters
            inParams["TcpMaxConnectRetransmissions"] = TcpMaxConnectRetransmissions;
            return InvokeMethod("SetTcpMaxConnectRetransmissions", inParams);
        }

        public UInt32 SetTcpMaxDataRetransmissions(UInt32 TcpMaxDataRetransmissions)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpMaxDataRetransmissions");
            // Set the values of the input parameters
            inParams["TcpMaxDataRetransmissions"] = TcpMaxDataRetransmissions;
            return InvokeMethod("SetTcpMaxDataRetransmissions", inParams);
        }

        public UInt32 SetTcpNumConnections(UInt32 TcpNumConnections)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpNumConnections");
            // Set the values of the input parameters
            inParams["TcpNumConnections"] = TcpNumConnections;
            return InvokeMethod("SetTcpNumConnections", inParams);
        }

        public UInt32 SetTcpUseRFC1122UrgentPointer(bool TcpUseRFC1122UrgentPointer)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpUseRFC1122UrgentPointer");
            // Set the values of the input parameters
            inParams["TcpUseRFC1122UrgentPointer"] = TcpUseRFC1122UrgentPointer;
            return InvokeMethod("SetTcpUseRFC1122UrgentPointer", inParams);
        }

        public UInt32 SetTcpWindowSize(UInt16 TcpWindowSize)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetTcpWindowSize");
            // Set the values of the input parameters
            inParams["TcpWindowSize"] = TcpWindowSize;
            return InvokeMethod("SetTcpWindowSize", inParams);
        }

        public UInt32 SetWINSServer(string WINSPrimaryServer, string WINSSecondaryServer)
        {
            // Get an input parameters object for this method
            ManagementBaseObject inParams = this.theObj.GetMethodParameters("SetWINSServer");
            // Set the values of the input parameters
            inParams["WINSPrimaryServer"] = WINSPrimaryServer;
            inParams["WINSSecondaryServer"] = WINSSecondaryServer;
            return InvokeMethod("SetWINSServer", inParams);
        }

        // The class method
        private static string CreatedClassPath = "Win32_NetworkAdapterConfiguration";
        /// <summary>
        /// Performs one full enumeration per call. If name does not match an IP-enabled adapter's
        /// description, the returned object is still non-null but unusable.
        /// </summary>
        public static Win32_NetworkAdapterConfiguration CreateInstanceBy(string name)
        {
            return new Win32_NetworkAdapterConfiguration(name);
        }

        /// <summary>
        /// Returns the Description of every adapter whose IPEnabled equals the flag. Passing false
        /// lists the non-IP-enabled adapters, and none of those names can be used with
        /// CreateInstanceBy, because the constructor only matches IP-enabled adapters.
        /// </summary>
        public static string[] GetIpEnabledDeviceNames(bool ipEnabled)
        {
            System.Management.ManagementClass oMClass = new ManagementClass(CreatedClassPath);
            ManagementObjectCollection moc = oMClass.GetInstances();
            List<string> deviceNames = new List<string>();
            bool enabled;
            foreach (ManagementObject mo in moc)
            {
                enabled = (bool)mo["ipEnabled"];
                // Duplicate descriptions are kept, and null descriptions are added as null
                // entries. The order follows WMI enumeration order.
                if (enabled == ipEnabled)
                    deviceNames.Add((string)mo["Description"]);
            }

            // Returns an empty array, not null, when no adapter matches.
            return deviceNames.ToArray();
        }
    }
}
