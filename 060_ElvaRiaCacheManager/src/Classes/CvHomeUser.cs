/*
 * Holds the settings of one home account and fills them from the local machine registry when
 * constructed. The constructor runs Initilize to set defaults and the current proxy, then
 * LoadRegistrySettings. That call resets the fields again, reads the cache flag, the wireless
 * licence, and the account name, password and keep-alive setting, fills an empty name from the
 * licence, and derives CurrentUserType. Failures are logged and leave defaults in place; only a
 * ThreadAbortException escapes. The two Save methods write values back in the same form the
 * loaders read.
 */
using System;
using System.Collections;
using System.Data;
using Microsoft.Win32;
using System.Net;
using ElvaRiaPackageUtil;
using Log = ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager.Classes
{
	/// <summary>
	/// A class represents a home user.  It's a singleton.  
	/// </summary>
	internal class CvHomeUser : IDisposable
	{
		#region Members
		internal const string		DEFAULT_ACCOUNT_NAME = "Default";
		/// <summary>
		/// Used as bit flags, so a user can be both Wireless and Home, giving 0x03; Unknown (0)
		/// means neither bit is set.
		/// </summary>
		internal enum AccountType
		{
			Unknown		= 0x00,
			Wireless	= 0x01,
			Home		= 0x02
		}
		private bool				blDisposed;
		private bool				blDoesExist;
		private bool				blIsAnonymousEnabled;
		private bool				blIsReferrerEnabled;
        private bool                blIsLocalCacheEnabled;
		private bool				blIsWebReqKeptAlive;
		/// <summary>
		/// Bit set of AccountType values, changed through AddAccountType and RemoveAccountType and
		/// rebuilt from Unknown by AnalyzeUserType.
		/// </summary>
		private AccountType			intUserType;
		private string				strWirelessLicKey;
		private string				strUserName;
		/// <summary>
		/// Kept in plain text in memory; it is encrypted through CvCrypto only when written to the
		/// registry and decrypted again on load.
		/// </summary>
		private string				strPassword;
		private string				strServerLocation;
		/// <summary>
		/// Replaced only through AllowedSites, which ignores null, so it stays a list until Dispose
		/// clears the reference.
		/// </summary>
		private ArrayList			lstAllowedSite;
		/// <summary>
		/// Starts as the system default proxy and is then replaced by the one CvNetEx reports, see
		/// Initilize.
		/// </summary>
		private IWebProxy			hdlProxy;
		# endregion

		# region Properties
		internal bool Disposed 
		{
			get { return blDisposed; }
		}
		internal string UserName
		{
			get { return strUserName; }
			// A null assignment is stored as an empty string, so later Length checks on the name
			// can rely on a non-null value.
			set
			{
				if(value != null)
				{
					strUserName = value;
				}
				else
				{
					strUserName = string.Empty;
				}
			}
		}
		internal string Password
		{
			get { return strPassword; }
			set
			{
				if(value != null)
				{
					strPassword = value;
				}
				else
				{
					strPassword = string.Empty;
				}
			}
		}
		internal string WirelessLicense
		{
			get{ return strWirelessLicKey; }
			// Null becomes empty before trimming, so the stored key is never null and input such
			// as "  key  " is kept as "key".
			set
			{
				if(value == null)
				{
					value = string.Empty;
				}

				strWirelessLicKey = value.Trim();
			}
		}
		internal IWebProxy Proxy
		{
			get{ return hdlProxy; }
			set{ hdlProxy = value; }
		}
		internal bool IsAnonymousEnabled
		{
			get{ return blIsAnonymousEnabled; }
			set{ blIsAnonymousEnabled = value; }
		}
		internal bool IsReferrerEnabled
		{
			get{ return blIsReferrerEnabled; }
			set{ blIsReferrerEnabled = value; }
		}
		internal ArrayList AllowedSites
		{
			get{ return lstAllowedSite; }

			// A null value is ignored and the previous list kept, so assigning null never clears
			// the sites.
			set
			{
				if(value != null)
				{
					lstAllowedSite = value;
				}
			}
		}
		internal bool IsLocalCacheEnabled
		{
			get{ return blIsLocalCacheEnabled;  }
			set{ blIsLocalCacheEnabled = value; }
		}
		internal bool IsWebRequestKeptAlive
		{
			get{ return blIsWebReqKeptAlive; }
			set{ blIsWebReqKeptAlive = value; }
		}
		internal string ServerLocation
		{
			get{ return strServerLocation; }

			// Same rule as WirelessLicense: null becomes empty and other values are trimmed.
			set
			{
				if(value == null)
				{
					strServerLocation = string.Empty;
				}
				else
				{
					strServerLocation = value.Trim();
				}
			}
		}
		/// <summary>
		/// Read-only from outside; AnalyzeUserType sets it from the loaded name, password and
		/// wireless state.
		/// </summary>
		internal AccountType CurrentUserType
		{
			get{ return intUserType; }
		}
		internal bool Exists
		{
			get{ return blDoesExist; }
		}
		#endregion
		
		#region Constructors
		/// <summary>
		/// Initilize runs here and again inside LoadRegistrySettings; any exception other than a
		/// thread abort is logged and the object is still returned with whatever values were set by
		/// then.
		/// </summary>
		internal CvHomeUser()
		{
			try
			{
				this.Initilize();
				this.LoadRegistrySettings();
			
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while initilizing a home user.", "{BB9B38B2-FE00-4be7-9429-5ACA88FCCB22}");
			}
		}
		#endregion
		
		#region IDisposable Members
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		/// <summary>
		/// Only an explicit Dispose marks the object disposed, but both paths drop the list and
		/// proxy references, so AllowedSites and Proxy return null afterwards.
		/// </summary>
		protected void Dispose(bool disposing)
		{
			if(!blDisposed)
			{
				if(disposing)
				{ 
					blDisposed = true; 
				}

				lstAllowedSite = null;
				hdlProxy = null;
			}
		}	
		#endregion

		# region Private Methods
		/// <summary>
		/// Sets every field to its default: keep-alive, anonymous access and local cache on,
		/// referrer off, type Unknown, strings empty and a new empty allowed-site list.
		/// </summary>
		private void Initilize()
		{
            CvNetEx hdlNetEx = null;		
		
			try
			{
				blDisposed = false;
				// The default proxy is assigned first so that, if CvNetEx fails below, Proxy still
				// holds that default instead of null.
				hdlProxy = WebRequest.DefaultWebProxy;
				blDoesExist = false;
				blIsWebReqKeptAlive = true;
				blIsAnonymousEnabled = true;
                blIsLocalCacheEnabled = true;
				blIsReferrerEnabled = false;
				intUserType	= AccountType.Unknown;
				strWirelessLicKey = string.Empty;
				strUserName = string.Empty;
				strPassword = string.Empty;
				strServerLocation = string.Empty;
				lstAllowedSite = new ArrayList();
				
				// Get proxy
				hdlNetEx = new CvNetEx();
				hdlProxy = hdlNetEx.GetCurrentProxy();
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while initializing a home user.", "{8BD5B876-EF27-4be9-A64C-F243F7F4B6ED}");
			}
			finally
			{
				if(hdlNetEx != null)
				{
					// The helper is disposed whether or not the proxy lookup succeeded.
					hdlNetEx.Dispose();
				}
			}
		}
		/// <summary>
		/// Writes the name unchanged and the password encrypted through CvCrypto to the Home key,
		/// creating the key if absent, then removes the legacy values from the Library key so
		/// LoadRegistryHomeSettings no longer falls back to them. Unlike the other methods here it
		/// logs and rethrows failures, so callers must handle the exception; false comes back only
		/// when the key cannot be opened.
		/// </summary>
		private bool SaveAuthenticationInfoToLocal()
		{
			// Init
			bool			blRet = false;
			RegistryKey		hdlRegKey = null;
            CvCrypto        hdlCrypto = null;
			
			try
			{
                // Init.
                hdlCrypto = new CvCrypto();
				
				// Check		
				hdlRegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home");
				if(hdlRegKey != null)
				{
					hdlRegKey.SetValue("HomeAccountName", this.strUserName);	
					hdlRegKey.SetValue("HomeAccountPassword", hdlCrypto.EncryptTo64BaseString(this.strPassword));
					blRet = true;
	
					// Remove the old value
					this.DeleteOldAuthenticationInfo();				
				}
				
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while saving the authentication info.", "{B2178D18-549A-47e8-831C-D9CC0EE7D091}");
				throw exp;
			}
			finally
			{
				if(hdlRegKey != null)
				{
					hdlRegKey.Close();
				}
				if(hdlCrypto != null)
				{
                    hdlCrypto.Dispose();
				}
			}
		}
        /// <summary>
        /// Stores the cache flag as 1 or 0, the form LoadRegistryCacheSetting reads back, treating
        /// any value above 0 as enabled; returns false if the key cannot be opened or the write
        /// throws.
        /// </summary>
        private bool SaveLocalCacheInfoToLocal()
        {
            try
            {
                // Check
                using(RegistryKey hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home"))
                {
                    if(hdlReg != null)
                    {
                        if(this.blIsLocalCacheEnabled)
                        {
                            hdlReg.SetValue("LocalCacheEnabled", 1);
                        }
                        else
                        {
                            hdlReg.SetValue("LocalCacheEnabled", 0);
                        }
                
                        return true;
                    }
                }

                return false;
             }
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while saving the local cache info.", "{4CEDDD3D-4879-4C4A-8BA9-31979DC5AA50}");
                return false;
			}
        }
		/// <summary>
		/// Runs the loads in a fixed order: home settings must set the name before
		/// SetDefaultUserName fills an empty one, and both must finish before AnalyzeUserType reads
		/// name and password. Each step runs even after an earlier one fails, and the result is
		/// false if any step returned false.
		/// </summary>
		private bool LoadRegistrySettings()
		{
			// Init
			bool	blRet = true;
		
			try
			{
				// Init
				this.Initilize();
				
				if(this.LoadRegistryCacheSetting() == false)
				{
					blRet = false;
				}
				if(this.LoadRegistryWirelessSettings() == false)
				{
					blRet = false;
				}
				if(this.LoadRegistryHomeSettings() == false)
				{
					blRet = false;
				}
				// Its failures are logged inside it and do not change the result.
				this.SetDefaultUserName();
				if(this.AnalyzeUserType() == false)
				{
					blRet = false;
				}
						
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while loading user info from the registry.", "{F9F031BB-9B64-444a-AD1D-A4C42C2C046C}");
				return false;
			}
		}
        /// <summary>
        /// Reads LocalCacheEnabled from the Home key and repairs it. A missing value is written as
        /// 1. A value that does not parse as an integer is overwritten with the 0 that a failed
        /// TryParse leaves in lngIsCache, so "yes" ends up stored as 0 and disables the cache,
        /// while "2" enables it.
        /// </summary>
        private bool LoadRegistryCacheSetting()
        {
            // Init. 
            bool		blRet			= true;
			// Default written when the value is missing: 1, meaning enabled.
			int			lngIsCache		= 1;
			object		hdlValue        = null;
            RegistryKey	hdlReg          = null;

            try
            {
                // Get the value
                hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home");
                if(hdlReg != null)
                {
                    hdlValue	= hdlReg.GetValue("LocalCacheEnabled");
                    if(hdlValue == null)
                    {
                        hdlReg.SetValue("LocalCacheEnabled", lngIsCache);
                    }
                    else 
                    {
                        if(Int32.TryParse(hdlValue.ToString(), out lngIsCache) == false)
                        {
                            hdlReg.SetValue("LocalCacheEnabled", lngIsCache);
                        }
                    }

                    // Check the valu and start the memory cache server
                    if(lngIsCache > 0)
                    {
                        this.blIsLocalCacheEnabled = true;
                    }
                    else
                    {
                        this.blIsLocalCacheEnabled = false;
                    }
                }
                else
                {
                    // When the key cannot be opened, the field keeps its Initilize default of
                    // enabled and only the result reports failure.
                    Log.LoggerManager<CvLogger>.RecordMessage(null, 
					    string.Format("Cannot get/create registry while checking whether or not the local cache is enabled. Registry Key: {0}", "SOFTWARE\\ElvaRia\\ElvaRia Home"),
					    "{CED07122-8640-4615-BC4D-1AB360ADFFCE}");
                    blRet = false;
                }

                return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while checking whether or not the cache is enabled in the registry.", "{F5FD9244-C85B-45b5-82FF-93FBBC265847}");
                return false;
			}
            finally
            {
                if(hdlReg != null)
                {
                    hdlReg.Close();
                }
            }
        }
		/// <summary>
		/// Copies the WirelessLicence value from the Library key as stored, without the trimming
		/// the WirelessLicense setter applies; an absent value gives an empty string, and a
		/// non-string value makes the cast throw, which is logged and returns false.
		/// </summary>
		private bool LoadRegistryWirelessSettings()
		{
			// Init
			bool		blRet		= true;
            RegistryKey	hdlReg      = null;

			try
			{
				// Try to find out whether it's a wireless service or not.
				hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library");
				if(hdlReg != null)
				{
					this.strWirelessLicKey = (string)hdlReg.GetValue("WirelessLicence", string.Empty);
				}
				else
				{
					Log.LoggerManager<CvLogger>.RecordMessage(null, 
						string.Format("Cannot get/create registry while getting the Wireless license key info. Registry Key: {0}", "SOFTWARE\\ElvaRia\\ElvaRia Library"),
						"{72B3824B-7958-4a6a-AFF9-D5B7B2E69879}");
						blRet = false;
				}

				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while loading the Wireless license from the registry.", "{BB4A7347-7D48-4ab3-A9DF-7F578FBA9C88}");
				return false;
			}
            finally
            {
                if(hdlReg != null)
                {
                    hdlReg.Close();
                }
            }
		}
		/// <summary>
		/// Runs three steps, each in its own try block so one failing does not stop the others. It
		/// reads name and encrypted password from the Home key, falls back to the legacy Library
		/// values when both are empty, and reads the keep-alive setting. Any failed step makes the
		/// result false, but whatever was already loaded is kept.
		/// </summary>
		private bool LoadRegistryHomeSettings()
		{
			// Init
			int				lngVal	= 0;
			bool			blRet   = true;	
			RegistryKey		hdlReg  = null;
			CvCrypto		hdlCrypto = null;
			
			try
			{
				// Init
                hdlCrypto = new CvCrypto();
				
				try
				{
					// Try to get the user name and password if it's a new Home licenses key.
					hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home");
					if(hdlReg != null)
					{		
						this.strUserName = (string)hdlReg.GetValue("HomeAccountName", string.Empty);						
						this.strPassword = (string)hdlReg.GetValue("HomeAccountPassword", string.Empty);
						// Turns the stored text back into the plain password; the same CvCrypto
						// instance also serves the Library fallback below.
						this.strPassword = hdlCrypto.Decrypt64BaseString(this.strPassword);
					}
					else
					{
						Log.LoggerManager<CvLogger>.RecordMessage(null, 
							string.Format("Cannot get/create registry while getting the Home user info. Registry Key: {0}", "SOFTWARE\\ElvaRia\\ElvaRia Home"),
							"{39257EAA-ACD6-49b6-99D8-BF7EB8D7FA70}");
						blRet = false;
					}
				}
				catch(System.Threading.ThreadAbortException exp)
				{ 
					throw exp; 
				}
				catch(Exception exp)
				{
                    Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while getting Home username/password from Home registry key.", "{B0D73780-49B9-4b49-AECB-1A89BF6914DF}");
					blRet = false;
				}
				finally
				{
					if(hdlReg != null)
					{
						hdlReg.Close();
					}
				}
		
				// If it's an old Home license key, get the user name and password.
				try
				{
					// The Home key and the Library key are two different keys. The Home key is a 
					// new added key for the new home authentication. The Library key is an existed key. For the conpatible
					// issue, it will try to get the account info from the Home key first. If it could not get
					// the username or password, it will try to get the account from the Library key.
					if(this.strUserName.Length == 0 & this.strPassword.Length == 0)
					{
						// Reached only when both name and password are empty; a name without a
						// password, for example, keeps the Home values and skips the Library key.
						hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library");
						if(hdlReg != null)
						{
							this.strUserName = (string)hdlReg.GetValue("HomeManagerName", string.Empty);
							this.strPassword = (string)hdlReg.GetValue("HomeManagerPassword", string.Empty);
							this.strPassword = hdlCrypto.Decrypt64BaseString(this.strPassword);
						}
						else
						{
							Log.LoggerManager<CvLogger>.RecordMessage(null, 
								string.Format("Cannot get/create registry while getting the Home user info. Registry Key: {0}", "SOFTWARE\\ElvaRia\\ElvaRia Library"),
								"{69DAC388-9BD0-44bf-9E55-415D2743FEC2}");
							blRet = false;
						}
					}
				}
				catch(System.Threading.ThreadAbortException exp)
				{ 
					throw exp; 
				}
				catch(Exception exp)
				{
                    Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while getting Home username/password from Library registry key.", "{CB7751EF-87B7-400f-81EF-0DA649AE095D}");
					blRet = false;
				}
				finally
				{
					if(hdlReg != null)
					{
						hdlReg.Close();
					}
				}
		
				// Get WebRequest keep alive setting
				try
				{
					// Get the IsWebRequestKeptAlive info
					hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home");
					if(hdlReg != null)
					{
						// A missing value counts as 1, enabled. The cast needs a DWORD value: a
						// string stored here throws, the step is logged as failed, and keep-alive
						// stays at its default of true.
						lngVal = (Int32)hdlReg.GetValue("WebRequestKeepAlive", 1);					
						if(lngVal > 0)
						{
							this.blIsWebReqKeptAlive = true;
						}
						else
						{
							this.blIsWebReqKeptAlive = false;
						}
					}
					else
					{
						Log.LoggerManager<CvLogger>.RecordMessage(null, 
							string.Format("Cannot get/create registry while checking whether or not the Home remote service connection should be kept alive. Registry Key: {0}", "SOFTWARE\\ElvaRia\\ElvaRia Home"),
							"{E5F4EBE7-C5AC-4784-9D61-BD86599A21ED}");
						blRet = false;
					}		
				}
				catch(System.Threading.ThreadAbortException exp)
				{ 
					throw exp; 
				}
				catch(Exception exp)
				{
                    Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while checking whether or not the web request for Home service is kept alive or not.", "{444CD0B4-1BBD-4d7a-9F3D-69069F71A8DE}");
					blRet = false;
				}
				finally
				{
					if(hdlReg != null)
					{
						hdlReg.Close();
					}
				}
		
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while loading registry Home settings.", "{8F5B0976-8FE8-4d07-9737-EF23629AA744}");
				return false;
			}
			finally
			{
				if(hdlReg != null)
				{
					hdlReg.Close();
				}
				if(hdlCrypto != null)
				{
                    hdlCrypto.Dispose();
				}
			}
		}
		/// <summary>
		/// Removes the legacy name and password values. Passing false to DeleteValue makes an
		/// absent value a no-op instead of an error, so running it when nothing is stored still
		/// returns true.
		/// </summary>
		private bool DeleteOldAuthenticationInfo()
		{
			// Init. 
			RegistryKey			hdlReg   = null;
			
			try
			{
				// Remove the old value if it exists.			
				hdlReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library");
				if(hdlReg != null)
				{
					hdlReg.DeleteValue("HomeManagerName", false);
					hdlReg.DeleteValue("HomeManagerPassword", false);
				}

				return true;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while deleting old Home aunthentication info.", "{FB75CCC9-5F6E-4ee2-88FC-52787883671B}");
				return false;
			}
			finally
			{
				if(hdlReg != null)
				{
					hdlReg.Close();
				}
			}
		}
		private bool IsWirelessEnabled()
		{
			// Init
			bool	blRet = false;

			try
			{
                if(CacheManager.HasValidLicence == false)
				{
					blRet = false;
				}

				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{D3C8EA4F-496C-4a9f-8E6F-24EB3A225136}");
				return false;
			}
		}
		/// <summary>
		/// Replaces only an empty name, taking it from the licence; an existing name is kept. A
		/// CvLicense is created only in that case and is disposed in the finally block.
		/// </summary>
		private void SetDefaultUserName()
		{
            CvLicense   hdlLic = null;
			
			try
			{
				if(this.strUserName.Length == 0)
				{
					// No user name
                    hdlLic = new CvLicense();

					this.strUserName = hdlLic.Name;
				}  
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{9B186C70-736C-4da3-AC1E-5F6D1BE6830B}");
			}
			finally
			{
				if(hdlLic != null)
				{
                    hdlLic.Dispose();
				}
			}
		}
		#endregion

		#region Public Method
		/// <summary>
		/// ORs the flag in, so adding one twice has no effect: Unknown (0) plus Wireless gives 1,
		/// then plus Home gives 3.
		/// </summary>
		internal bool AddAccountType(AccountType intNewAccType)
		{
			// Init
			bool		blRet = true;
			
			try
			{
				this.intUserType |= intNewAccType;
				
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, 
					string.Format("Error occurred while adding account type. Type: {0}", intNewAccType.ToString()),
					"{A3BBB4A2-0A67-4b11-920F-89C6038AC120}");
				return false;
			}
		}
		internal bool RemoveAccountType(AccountType intExistAccType)
		{
			// Init
			bool		blRet = true;
			
			try
			{
				// Subtracts only when the bit is present: with type 3, removing Home tests 3 & 2 =
				// 2 > 0 and leaves 3 - 2 = 1; with type 1 the test gives 0 and nothing changes, so
				// a bit that is not set is never subtracted.
				if((this.intUserType & intExistAccType) > 0)
				{
					this.intUserType -= intExistAccType;
				}
				
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp,
					string.Format("Error occurred while removing account type. Type: {0}" + intExistAccType.ToString()),
					"{2A90AB59-6074-4873-9CCD-0AB681C502A0}");
				return false;
			}
		}
		/// <summary>
		/// Rebuilds the type from scratch. It starts at Unknown, adds Wireless when
		/// IsWirelessEnabled returns true, and adds Home only when name and password are both
		/// non-empty. A name taken from the licence with an empty password, for example, leaves
		/// Home unset.
		/// </summary>
		private bool AnalyzeUserType()
		{
			// Init
			bool		blRet = true;
			
			try
			{
				this.intUserType = AccountType.Unknown;

				// If the wireless is enabled, set it as wireless type
				if(this.IsWirelessEnabled() == true)
				{
					this.AddAccountType(AccountType.Wireless);
				}

				// If the Home has the valid user name and password, add Home type
				if(this.strUserName == null | this.strPassword == null)
				{
					this.RemoveAccountType(AccountType.Home);
				}
				else if(this.strUserName.Length > 0 & this.strPassword.Length > 0)
				{
					this.AddAccountType(AccountType.Home);
				}
				else
				{
					this.RemoveAccountType(AccountType.Home);
				}
								
				return blRet;
			}
			catch(System.Threading.ThreadAbortException exp)
			{ 
				throw exp; 
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, "Error occurred while analyzing the current user type.", "{70F9B60E-2D95-499f-AFC2-9052CF688B1F}");
				return false;
			}
		}
		#endregion
	}
}
