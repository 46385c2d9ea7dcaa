/*
 * Exposes the first video controller that WMI reports for the Win32_VideoController class as a
 * component with typed, read-only properties. The only way to build one is CreateInstance, which
 * runs the private constructor. The constructor enumerates the class's instances and keeps the
 * first one in theObj. Every getter then indexes theObj by WMI property name on each call and
 * casts the boxed result. The three date properties pass WMI datetime strings through
 * ManagementDateTimeConverter, and two of them fall back to DateTime.MinValue when that fails.
 */
using System.Management;
using System.ComponentModel;

namespace ElvaRia.Components.WMI
{
	// Class Win32_VideoController
	// Represents any device, or adapter.  This may include, but is
	// not limited to: VGA-compatible devices, 8514-compatible
	// devices, or other custom video adapter devices.
	public class Win32_VideoController : System.ComponentModel.Component
	{
		/// <summary>
		/// The single WMI instance that all getters read from. If the enumeration yields no
		/// instances, it stays null, and any getter then throws NullReferenceException.
		/// </summary>
		private ManagementObject theObj;
		
		// Initializes a new instance of the Win32_VideoController class.
		private Win32_VideoController()
		{
			// Queries all instances of the class named by CreatedClassName; the loop exits after
			// the first one.
			foreach(ManagementObject obj in new ManagementClass(CreatedClassName).GetInstances()) {
				theObj = obj;
				// Leaving here keeps whichever instance the enumeration returns first. On a
				// machine with two adapters, only that one is ever exposed.
				break;
			}
		}

		public ushort[] AcceleratorCapabilities {
			get {
				// Casting to an array or string type yields null when the WMI property is null, so
				// callers of these getters must handle null rather than an exception.
				return (ushort[])(theObj["AcceleratorCapabilities"]);
			}
		}

		public string AdapterCompatibility {
			get {
				return (string)theObj["AdapterCompatibility"];
			}
		}

		public string AdapterDACType {
			get {
				return (string)theObj["AdapterDACType"];
			}
		}

		public uint AdapterRAM {
			get {
				// Unboxing needs the stored value to be exactly a uint. A null property value
				// makes this cast throw NullReferenceException, and a value boxed as another
				// numeric type throws InvalidCastException. The same holds for every ushort, uint,
				// ulong and bool getter.
				return (uint)theObj["AdapterRAM"];
			}
		}

		public ushort Availability {
			get {
				return (ushort)theObj["Availability"];
			}
		}

		public string[] CapabilityDescriptions {
			get {
				return (string[])(theObj["CapabilityDescriptions"]);
			}
		}

		public string Caption {
			get {
				return (string)theObj["Caption"];
			}
		}

		public uint ColorTableEntries {
			get {
				return (uint)theObj["ColorTableEntries"];
			}
		}

		public uint ConfigManagerErrorCode {
			get {
				return (uint)theObj["ConfigManagerErrorCode"];
			}
		}

		public bool ConfigManagerUserConfig {
			get {
				return (bool)theObj["ConfigManagerUserConfig"];
			}
		}

		public string CreationClassName {
			get {
				return (string)theObj["CreationClassName"];
			}
		}

		public uint CurrentBitsPerPixel {
			get {
				return (uint)theObj["CurrentBitsPerPixel"];
			}
		}

		public uint CurrentHorizontalResolution {
			get {
				return (uint)theObj["CurrentHorizontalResolution"];
			}
		}

		public ulong CurrentNumberOfColors {
			get {
				return (ulong)theObj["CurrentNumberOfColors"];
			}
		}

		public uint CurrentNumberOfColumns {
			get {
				return (uint)theObj["CurrentNumberOfColumns"];
			}
		}

		public uint CurrentNumberOfRows {
			get {
				return (uint)theObj["CurrentNumberOfRows"];
			}
		}

		public uint CurrentRefreshRate {
			get {
				return (uint)theObj["CurrentRefreshRate"];
			}
		}

		public ushort CurrentScanMode {
			get {
				return (ushort)theObj["CurrentScanMode"];
			}
		}

		public uint CurrentVerticalResolution {
			get {
				return (uint)theObj["CurrentVerticalResolution"];
			}
		}

		public string Description {
			get {
				return (string)theObj["Description"];
			}
		}

		public string DeviceID {
			get {
				return (string)theObj["DeviceID"];
			}
		}

		public uint DeviceSpecificPens {
			get {
				return (uint)theObj["DeviceSpecificPens"];
			}
		}

		public uint DitherType {
			get {
				return (uint)theObj["DitherType"];
			}
		}

		public System.DateTime DriverDate {
			get {
				// Unlike InstallDate and TimeOfLastReset, there is no catch here. A null or
				// malformed DMTF string makes the conversion throw straight to the caller.
				return ManagementDateTimeConverter.ToDateTime((string)theObj["DriverDate"]);
			}
		}

		public string DriverVersion {
			get {
				return (string)theObj["DriverVersion"];
			}
		}

		public bool ErrorCleared {
			get {
				return (bool)theObj["ErrorCleared"];
			}
		}

		public string ErrorDescription {
			get {
				return (string)theObj["ErrorDescription"];
			}
		}

		public uint ICMIntent {
			get {
				return (uint)theObj["ICMIntent"];
			}
		}

		public uint ICMMethod {
			get {
				return (uint)theObj["ICMMethod"];
			}
		}

		public string InfFilename {
			get {
				return (string)theObj["InfFilename"];
			}
		}

		public string InfSection {
			get {
				return (string)theObj["InfSection"];
			}
		}

		public System.DateTime InstallDate {
			get {
				// A missing or unparsable value comes back as DateTime.MinValue rather than as an
				// exception. Callers should treat MinValue as "not available".
				try {
					return ManagementDateTimeConverter.ToDateTime((string)theObj["InstallDate"]);
				} catch {
					return System.DateTime.MinValue;
				}
			}
		}

		public string InstalledDisplayDrivers {
			get {
				return (string)theObj["InstalledDisplayDrivers"];
			}
		}

		public uint LastErrorCode {
			get {
				return (uint)theObj["LastErrorCode"];
			}
		}

		public uint MaxMemorySupported {
			get {
				return (uint)theObj["MaxMemorySupported"];
			}
		}

		public uint MaxNumberControlled {
			get {
				return (uint)theObj["MaxNumberControlled"];
			}
		}

		public uint MaxRefreshRate {
			get {
				return (uint)theObj["MaxRefreshRate"];
			}
		}

		public uint MinRefreshRate {
			get {
				return (uint)theObj["MinRefreshRate"];
			}
		}

		public bool Monochrome {
			get {
				return (bool)theObj["Monochrome"];
			}
		}

		public string Name {
			get {
				return (string)theObj["Name"];
			}
		}

		public ushort NumberOfColorPlanes {
			get {
				return (ushort)theObj["NumberOfColorPlanes"];
			}
		}

		public uint NumberOfVideoPages {
			get {
				return (uint)theObj["NumberOfVideoPages"];
			}
		}

		public string PNPDeviceID {
			get {
				return (string)theObj["PNPDeviceID"];
			}
		}

		public ushort[] PowerManagementCapabilities {
			get {
				return (ushort[])(theObj["PowerManagementCapabilities"]);
			}
		}

		public bool PowerManagementSupported {
			get {
				return (bool)theObj["PowerManagementSupported"];
			}
		}

		public ushort ProtocolSupported {
			get {
				return (ushort)theObj["ProtocolSupported"];
			}
		}

		public uint ReservedSystemPaletteEntries {
			get {
				return (uint)theObj["ReservedSystemPaletteEntries"];
			}
		}

		public uint SpecificationVersion {
			get {
				return (uint)theObj["SpecificationVersion"];
			}
		}

		public string Status {
			get {
				return (string)theObj["Status"];
			}
		}

		public ushort StatusInfo {
			get {
				return (ushort)theObj["StatusInfo"];
			}
		}

		public string SystemCreationClassName {
			get {
				return (string)theObj["SystemCreationClassName"];
			}
		}

		public string SystemName {
			get {
				return (string)theObj["SystemName"];
			}
		}

		public uint SystemPaletteEntries {
			get {
				return (uint)theObj["SystemPaletteEntries"];
			}
		}

		public System.DateTime TimeOfLastReset {
			get {
				try {
					// Uses the same MinValue fallback as InstallDate, so a property that WMI
					// leaves unset reads as MinValue.
					return ManagementDateTimeConverter.ToDateTime((string)theObj["TimeOfLastReset"]);
				} catch {
					return System.DateTime.MinValue;
				}
			}
		}

		public ushort VideoArchitecture {
			get {
				return (ushort)theObj["VideoArchitecture"];
			}
		}

		public ushort VideoMemoryType {
			get {
				return (ushort)theObj["VideoMemoryType"];
			}
		}

		public ushort VideoMode {
			get {
				return (ushort)theObj["VideoMode"];
			}
		}

		public string VideoModeDescription {
			get {
				return (string)theObj["VideoModeDescription"];
			}
		}

		public string VideoProcessor {
			get {
				return (string)theObj["VideoProcessor"];
			}
		}

		/// <summary>
		/// Factory in place of the private constructor. Each call runs the WMI enumeration again
		/// and returns a new wrapper bound to whichever instance comes first at that moment.
		/// </summary>
		public static Win32_VideoController CreateInstance() {
			Win32_VideoController newClass;
			newClass = new Win32_VideoController();
			return newClass;
		}
		
		/// <summary>
		/// The WMI class name the constructor passes to ManagementClass. As a static field
		/// initializer, it is set before any instance is constructed.
		/// </summary>
		private static string CreatedClassName = "Win32_VideoController";
	}
}
