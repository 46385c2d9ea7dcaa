using ElvaRia.Upload.Components.Controller.Database;

// TabletInfo
//
// This class holds the tablet info of a record.
//
// Written 		: 26/11/2008 (Wednesday)
// Last Modified	: 26/11/2008 (Wednesday)

namespace ElvaRia.Upload.Forms.Models
{
	public class TabletInfo : MobileInfo
	{ 
		/// <summary>
		/// This is the only tablet-specific field. Everything else is inherited from MobileInfo.
		/// </summary>
		public bool Eligible { get; set; }
	}
}
