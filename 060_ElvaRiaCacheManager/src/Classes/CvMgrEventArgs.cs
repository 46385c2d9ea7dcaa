/*
 * Event arguments based on CvEventArgs that add one settable IAsyncResult, which stays null until
 * a caller assigns it.
 */
using System;

using ElvaRiaPackageUtil;

namespace ElvaRia.Cache.Manager.Classes
{
	internal class CvMgrEventArgs 
		: CvEventArgs
	{
		#region Fields
		private IAsyncResult		hdlAsyncResult;
		#endregion
		
		#region Constructor
		internal CvMgrEventArgs()
		{
			this.hdlAsyncResult = null;
		}
		#endregion

		#region Properties
		internal IAsyncResult AsyncResult
		{
			get { return this.hdlAsyncResult; }
			set { this.hdlAsyncResult = value; }
		}
		#endregion

	}
}
