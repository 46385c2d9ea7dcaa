/*
 * Exposes the first disk drive reported by the WMI class Win32_DiskDrive as a Component with one
 * read-only property per WMI property. CreateInstance is the only way to build it. The private
 * constructor runs a single instance query and stores the first result in theObj, which every
 * getter then indexes by name. Which drive comes first depends on the order in which WMI
 * enumerates instances, not on anything chosen here.
 */
using System;
using System.ComponentModel;
using System.Management;

namespace ElvaRia.Components.WMI
{
    public class Win32_DiskDrive : Component
    {
        //constructor
        private Win32_DiskDrive()
        {
            // The loop stops after one object, so other drives are never read; with no drives,
            // theObj stays null and any property access throws NullReferenceException.
            foreach (ManagementObject obj in new ManagementClass(CreatedClassName).GetInstances()) { theObj = obj; break; }
        }
        /// <summary>
        /// Each getter casts the boxed value to one exact type, and unboxing demands an exact
        /// match. A ushort value read through a uint cast would throw InvalidCastException, and a
        /// null value for any value-type property throws NullReferenceException.
        /// </summary>
        public ushort Availability => (ushort)theObj["Availability"];
        public uint BytesPerSector => (uint)theObj["BytesPerSector"];
        /// <summary>
        /// Array casts return the WMI array as given, or null when the property has no value.
        /// </summary>
        public ushort[] Capabilities => (ushort[])theObj["Capabilities"];
        public string[] CapabilityDescriptions => (string[])theObj["CapabilityDescriptions"];
        public string Caption => (string)theObj["Caption"];
        public string CompressionMethod => (string)theObj["CompressionMethod"];
        public uint ConfigManagerErrorCode => (uint)theObj["ConfigManagerErrorCode"];
        public bool ConfigManagerUserConfig => (bool)theObj["ConfigManagerUserConfig"];
        public string CreationClassName => (string)theObj["CreationClassName"];
        /// <summary>
        /// UInt64 and ulong name the same type, so these getters unbox a boxed ulong.
        /// </summary>
        public UInt64 DefaultBlockSize => (ulong)theObj["DefaultBlockSize"];
        public string Description => (string)theObj["Description"];
        public string DeviceID => (string)theObj["DeviceID"];
        public bool ErrorCleared => (bool)theObj["ErrorCleared"];
        public string ErrorDescription => (string)theObj["ErrorDescription"];
        public string ErrorMethodology => (string)theObj["ErrorMethodology"];
        public string FirmwareRevision => (string)theObj["FirmwareRevision"];
        public uint Index => (uint)theObj["Index"];
        /// <summary>
        /// Any exception while reading or parsing the DMTF datetime string, including a null value,
        /// yields DateTime.MinValue instead of propagating.
        /// </summary>
        public DateTime InstallDate { get { try { return ManagementDateTimeConverter.ToDateTime((string)theObj["InstallDate"]); } catch { return DateTime.MinValue; } } }
        public string InterfaceType => (string)theObj["InterfaceType"];
        public uint LastErrorCode => (uint)theObj["LastErrorCode"];
        public string Manufacturer => (string)theObj["Manufacturer"];
        public UInt64 MaxBlockSize => (ulong)theObj["MaxBlockSize"];
        public UInt64 MaxMediaSize => (ulong)theObj["MaxMediaSize"];
        public bool MediaLoaded => (bool)theObj["MediaLoaded"];
        public string MediaType => (string)theObj["MediaType"];
        public UInt64 MinBlockSize => (ulong)theObj["MinBlockSize"];
        public string Model => (string)theObj["Model"];
        public string Name => (string)theObj["Name"];
        public bool NeedsCleaning => (bool)theObj["NeedsCleaning"];
        public uint NumberOfMediaSupported => (uint)theObj["NumberOfMediaSupported"];
        public uint Partitions => (uint)theObj["Partitions"];
        public string PNPDeviceID => (string)theObj["PNPDeviceID"];
        public ushort[] PowerManagementCapabilities => (ushort[])theObj["PowerManagementCapabilities"];
        public bool PowerManagementSupported => (bool)theObj["PowerManagementSupported"];
        public uint SCSIBus => (uint)theObj["SCSIBus"];
        public ushort SCSILogicalUnit => (ushort)theObj["SCSILogicalUnit"];
        public ushort SCSIPort => (ushort)theObj["SCSIPort"];
        public ushort SCSITargetId => (ushort)theObj["SCSITargetId"];
        public uint SectorsPerTrack => (uint)theObj["SectorsPerTrack"];
        public string SerialNumber => (string)theObj["SerialNumber"];
        public uint Signature => (uint)theObj["Signature"];
        public UInt64 Size => (ulong)theObj["Size"];
        public string Status => (string)theObj["Status"];
        public ushort StatusInfo => (ushort)theObj["StatusInfo"];
        public string SystemCreationClassName => (string)theObj["SystemCreationClassName"];
        public string SystemName => (string)theObj["SystemName"];
        public UInt64 TotalCylinders => (ulong)theObj["TotalCylinders"];
        public uint TotalHeads => (uint)theObj["TotalHeads"];
        public UInt64 TotalSectors => (ulong)theObj["TotalSectors"];
        public UInt64 TotalTracks => (ulong)theObj["TotalTracks"];
        public uint TracksPerCylinder => (uint)theObj["TracksPerCylinder"];
        //member variables
        private static string CreatedClassName = "Win32_DiskDrive";
        private System.Management.ManagementObject theObj;
        /// <summary>
        /// Each call runs a new WMI query, so separate instances can hold different snapshots if
        /// the drives change between calls.
        /// </summary>
        public static Win32_DiskDrive CreateInstance()
        {
            return new Win32_DiskDrive();
        }
    }
}
