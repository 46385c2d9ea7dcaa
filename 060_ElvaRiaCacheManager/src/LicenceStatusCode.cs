namespace ElvaRia.Cache.Manager
{
	/// <summary>
	/// The hundreds digit gives the class; for example, 603 is in the 600s.
	/// </summary>
	public enum LicenceStatusCode
	{
		// 200s : valid and active
		Valid = 202,

		// 400s : invalid or misconfigured
		Invalid = 401,

		// 600s : valid but forbidden
		Expired = 603,

		// 700s : no licence key entered
		Unregistered = 703
	}
}
