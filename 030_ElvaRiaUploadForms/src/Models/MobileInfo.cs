using ElvaRia.Upload.Components.Controller.Database;

// MobileInfo
//
// This class holds the mobile info of a record.
//
// Written 		: 26/11/2008 (Wednesday)
// Last Modified	: 26/11/2008 (Wednesday)

namespace ElvaRia.Upload.Forms.Models
{
	/// <summary>
	/// This class holds per-record encoding details for mobile output. TabletInfo extends it.
	/// </summary>
	public class MobileInfo
	{
		public bool Encoded { get; set; }


		public int MaxResolution { get; set; }


		public DataLocations DataDestination { get; set; }
	}
}
