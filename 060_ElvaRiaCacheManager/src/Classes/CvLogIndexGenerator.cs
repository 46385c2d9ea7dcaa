/*
 * Builds an HTML page linking to the service's log folders and log files. The constructor records
 * the service executable folder once, and GetLogIndexFile calls GenerateLogIndexFile to write the
 * page into the temp folder. Generation loads the LogIndex template resource and replaces each
 * section placeholder with list items from the Get…Info helpers. Sections with nothing found get
 * an N/A item, and the result is written out. Errors are logged and yield an empty string or an
 * unwritten file rather than an exception.
 */
using System;
using System.IO;
using System.Reflection;
using ElvaRiaPackageUtil;
using Log = ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager.Classes
{
	/// <summary>
	/// Create the log index file
	/// </summary>
	internal class CvLogIndexGenerator
	{
		#region Member
		/// <summary>
		/// Markup for one list item; the two tokens below are replaced with the link target and its
		/// visible text.
		/// </summary>
		private	const string INFO_TEMPLET			= "<li><a href=\"{A00F0A86-E7B2-4591-830E-C8C46B288769}\">{ADFA4578-8560-4d0e-B7A8-C3EAD0AC3394}</a></li>";
		private	const string INFO_TEMPLET_REF		= "{A00F0A86-E7B2-4591-830E-C8C46B288769}";
		private	const string INFO_TEMPLET_TEXT		= "{ADFA4578-8560-4d0e-B7A8-C3EAD0AC3394}";
		private const string DEFAULT_INFO			= "<li>N/A</li>";

		/// <summary>
		/// Section placeholders expected in the LogIndex template, each replaced with one block of
		/// list items.
		/// </summary>
		private	const string LOG_DIR_INFO			= "{A1E041B3-DD51-44ae-AA55-1FF79787DBA3}";
		private	const string MAIN_LOG_INFO			= "{E4801381-EE20-4b66-968A-848888DF1390}";
		private	const string CONVERSION_LOG_INFO	= "{0A8DD093-9CDE-4d73-ADCD-852F26FCB20C}";
		private	const string CONVERSION_DETAILS		= "{47B9E733-9FA6-4dc5-B53B-034B26CD0DC4}";
		private	const string NETWORK_LOG_INFO		= "{9E8FD251-A0F5-40d2-9DC0-CB54A1E3BCD8}";
		private	const string MISCELLANEOUS_LOG_INFO	= "{A1A2DBBC-4386-480a-BDEB-003EE5F5C4CF}";

		private	const string HOME_LOG_DIR			= @"ElvaRia Home Service\";
		private	const string MISCELLANEOUS_LOG_DIR	= @"ElvaRia Utility";
		private	const string MAIN_LOG_PREFIX		= @"MainLog";
		private	const string MAIN_LOG_EXTENSION		= @".txt";
		private	const string CONVERSION_LOG_PREFIX	= @"ConversionLog";
		private	const string CONVERSION_LOG_EXTENSION = @".txt";
		private	const string CONVERSION_DETAILS_LOG_PREFIX = @"ConversionStatus";
		private	const string CONVERSION_DETAILS_LOG_EXTENSION = @".xml";
		private	const string NETWORK_LOG_PREFIX		= @"NetworkLog";
		private	const string NETWORK_LOG_EXTENSION	= @".txt";
		private	const string MISCELLANEOUS_LOG_PREFIX = @"ElvaRiaUtilLog";
		private	const string MISCELLANEOUS_LOG_EXTENSION = @".txt";

		/// <summary>
		/// Joined directly with relative names such as Logs\, so it must end with a separator; if
		/// the constructor's lookup failed it stays null and the paths become relative to the
		/// current directory.
		/// </summary>
		private string strSvcExeDirPath;

		#endregion
		
		#region Constructors
		
		internal CvLogIndexGenerator()
		{
            CvNetEx hdlNetEx = null;

			try
			{
				hdlNetEx = new CvNetEx();
				strSvcExeDirPath = hdlNetEx.GetLibraryServerExecutableDirPath();
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{B6E7B59F-467E-4f40-984B-0E36C9AA62BF}");
			}

		}
		#endregion
		
		#region Public Methods

		/// <summary>
		/// Returns the full path of the generated page in the temp folder, or an empty string when
		/// no file is there after generation or an error occurs.
		/// </summary>
		internal string GetLogIndexFile()
		{
			string strDesFile;

			try
			{
				strDesFile = Path.Combine(Path.GetTempPath(), "ElvaRiaWirelessLogIndex.htm");

				GenerateLogIndexFile(strDesFile);

				if(File.Exists(strDesFile) == false) 
				{
					strDesFile = string.Empty;
				}

				return strDesFile;
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{5B99996A-8D80-40ca-B7B5-9C56F83A1B5E}");
				return string.Empty;
			}
		}

		/// <summary>
		/// Fills the sections in a fixed order, and each Replace swaps every occurrence of its
		/// token. Returns without writing when the template cannot be loaded, leaving the
		/// destination file as it was.
		/// </summary>
		internal void GenerateLogIndexFile(string lpStrDesFilePath)
		{
			// Init
			string		strTMPContent;
			string		strInfo;
			

			try
			{
				strTMPContent = GetLogIndexTemplet();
				if(strTMPContent == null)
				{
					return;
				}

				// Log dir
				strInfo = GetLogFileLocationInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(LOG_DIR_INFO, strInfo);

				// Main log
				strInfo = GetMainLogFileInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(MAIN_LOG_INFO, strInfo);

				strInfo = GetConversionLogFileInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(CONVERSION_LOG_INFO, strInfo);

				strInfo = GetConversionDetailLogFileInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(CONVERSION_DETAILS, strInfo);

				strInfo = GetNetworkLogFileInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(NETWORK_LOG_INFO, strInfo);

				strInfo = GetMiscellaneousLogFileInfo();
				if(strInfo.Length == 0)
				{
					strInfo = DEFAULT_INFO;
				}
				strTMPContent = strTMPContent.Replace(MISCELLANEOUS_LOG_INFO, strInfo);

				// Write the content to the destnation file
				WriteContentToFile(lpStrDesFilePath, strTMPContent);

			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{564312BF-4A7B-46b6-AE12-D2EB959EB6E2}");
			}
		}
		#endregion
		
		#region Private Methods 
		
		/// <summary>
		/// Returns null instead of throwing so GenerateLogIndexFile can stop before writing
		/// anything.
		/// </summary>
		private string GetLogIndexTemplet()
		{
			try
			{
				return Cache.Manager.Properties.Resources.LogIndex;
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{60D4F3B4-F9B9-46f9-AC99-CDFC6CA04B59}");
				return null;
			}
		}
		/// <summary>
		/// Adds one item for each folder that exists: the whole log folder, the home-service
		/// subfolder and the utility subfolder.
		/// </summary>
		private string GetLogFileLocationInfo()
		{
			// Init.
			string strRet = string.Empty;
			string strDir = string.Empty;
						
			try
			{
				// All log
				strDir = strSvcExeDirPath + "Logs\\";
				if(Directory.Exists(strDir) == true)
				{	
					// Replace runs over the whole accumulated string right after each append;
					// earlier items have no tokens left, so only the newly added template gets
					// filled.
					strRet = string.Format("{0}{1}\r\n", strRet, INFO_TEMPLET);
					strRet = strRet.Replace(INFO_TEMPLET_REF, strDir);
					strRet = strRet.Replace(INFO_TEMPLET_TEXT, @"View all log file folder.");
				}

				// Home service
				strDir = strSvcExeDirPath + "Logs\\ElvaRia Home Service\\";
				if(Directory.Exists(strDir) == true)
				{	
					strRet = string.Format("{0}{1}\r\n", strRet, INFO_TEMPLET);
					strRet = strRet.Replace(INFO_TEMPLET_REF, strDir);
					strRet = strRet.Replace(INFO_TEMPLET_TEXT, @"View Wireless log file folder.");
				}

				// Miscellaneous
				strDir = strSvcExeDirPath + @"Logs\ElvaRia Utility";
				if(Directory.Exists(strDir) == true)
				{	
					strRet = string.Format("{0}{1}\r\n", strRet, INFO_TEMPLET);
					strRet = strRet.Replace(INFO_TEMPLET_REF, strDir);
					strRet = strRet.Replace(INFO_TEMPLET_TEXT, @"View miscellaneous log file folder.");
				}

				return strRet;
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{3999F0EC-71D4-48aa-A141-CCC5DDE34A64}");
				return string.Empty;
			}
		}
		/// <summary>
		/// Lists files matching prefix*extension, e.g. MainLog*.txt, as items whose link target is
		/// the full path and whose text is the file name. The loop walks the array from its end, so
		/// items come out in the reverse of GetFiles order. A file that fails is logged and
		/// skipped, and a missing folder gives an empty string.
		/// </summary>
		private string GetLogFileInfo(string lpStrDirPath, 
			string lpStrFilePrefix, string lpStrFileExtension)
		{
			// Init.
			string			strRet = string.Empty;
			DirectoryInfo	hdlLogDir = null;
			FileInfo[]		arrFiles = null;
						
			try
			{
				hdlLogDir = new DirectoryInfo(lpStrDirPath);
				if(hdlLogDir.Exists)
				{					
					arrFiles = hdlLogDir.GetFiles(string.Format("{0}*{1}", lpStrFilePrefix, lpStrFileExtension));					
					for(int i = arrFiles.Length - 1; i >= 0; i--)
					{
						string			strTMP	 = INFO_TEMPLET;
						FileInfo		hdlFInfo = null;

						try
						{
							hdlFInfo = arrFiles[i];

							strTMP = strTMP.Replace(INFO_TEMPLET_REF, hdlFInfo.FullName);
							strTMP = strTMP.Replace(INFO_TEMPLET_TEXT, hdlFInfo.Name);
							strRet = string.Format("{0}{1}\r\n", strRet, strTMP);

						}
						catch(Exception exp)
						{
                            Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{54300D18-45B0-4617-ACFB-6EF958839C6D}");
						}
					}
				}

				return strRet;
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{768AEE14-75AB-4c18-B7D1-2E4D5B1E9852}");
				return string.Empty;
			}
		}
		/// <summary>
		/// The main, conversion, conversion-status and network logs all come from the home-service
		/// subfolder; only prefix and extension differ.
		/// </summary>
		private string GetMainLogFileInfo()
		{
			// Init.
			string strDir = string.Empty;
						
			try
			{
				strDir = strSvcExeDirPath + "Logs\\ElvaRia Home Service\\";

				return GetLogFileInfo(strDir, 
					MAIN_LOG_PREFIX,
					MAIN_LOG_EXTENSION);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{E2BE668E-4916-4455-9AE8-E78FFA3FD26A}");
				return string.Empty;
			}
		}
		private string GetConversionLogFileInfo()
		{
			// Init.
			string strDir = string.Empty;
						
			try
			{
				strDir = strSvcExeDirPath + "Logs\\ElvaRia Home Service\\";

				return GetLogFileInfo(strDir, 
					CONVERSION_LOG_PREFIX,
					CONVERSION_LOG_EXTENSION);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{ECB138C7-BEBB-4c80-9FB5-A7A1B65EB281}");
				return string.Empty;
			}
		}
		private string GetConversionDetailLogFileInfo()
		{
			// Init.
			string strDir = string.Empty;
						
			try
			{
				strDir = strSvcExeDirPath + "Logs\\ElvaRia Home Service\\";

				return GetLogFileInfo(strDir, 
					CONVERSION_DETAILS_LOG_PREFIX,
					CONVERSION_DETAILS_LOG_EXTENSION);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{9FEB91D8-E869-4751-A676-D8490D97D816}");
				return string.Empty;
			}
		}
		private string GetNetworkLogFileInfo()
		{
			// Init.
			string strDir = string.Empty;
						
			try
			{
				strDir = strSvcExeDirPath + "Logs\\ElvaRia Home Service\\";

				return GetLogFileInfo(strDir, 
					NETWORK_LOG_PREFIX,
					NETWORK_LOG_EXTENSION);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{54EB2B04-76FC-47c1-ADA3-43FBAB0D7E4A}");
				return string.Empty;
			}
		}
		private string GetMiscellaneousLogFileInfo()
		{
			// Init.
			string strDir = string.Empty;
						
			try
			{
				// This path has no trailing separator, which DirectoryInfo accepts as it stands.
				strDir = strSvcExeDirPath + @"Logs\ElvaRia Utility";

				return GetLogFileInfo(strDir, 
					MISCELLANEOUS_LOG_PREFIX, 
					MISCELLANEOUS_LOG_EXTENSION);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{ABAF8266-789A-4ead-8E2C-C67F10C37906}");
				return string.Empty;
			}
		}
		/// <summary>
		/// FileMode.Create replaces any existing file. The writer is disposed before the stream so
		/// its buffered text is flushed into the file; disposing the stream afterwards adds
		/// nothing.
		/// </summary>
		private void WriteContentToFile(string lpStrDesFilePath, string lpStrContent)
		{
			// Init
			FileStream		hdlDesFsm  = null;
			StreamWriter	hdlWriter  = null;
	

			try
			{
				hdlDesFsm = new FileStream(lpStrDesFilePath, FileMode.Create);
				hdlWriter = new StreamWriter(hdlDesFsm);

				hdlWriter.Write(lpStrContent);
			}
			catch(Exception exp)
			{
                Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{3CF9C591-6652-4b6f-8E0F-F6125F4E5AD0}");
			}
			finally
			{

				if(hdlWriter != null)
				{
					hdlWriter.Dispose();
				}
				if(hdlDesFsm != null)
				{
					hdlDesFsm.Dispose();
				}
			}
		}

		// For the temperary testing
		private void ReadResource()
		{
			// Init
			string strRes = "ElvaRia.Cache.Manager.Documents.LogIndex.htm";

			
			// Get the resource
			Assembly hdlAssemb    = Assembly.GetExecutingAssembly();
			// GetManifestResourceStream returns null when no resource has this name, and the
			// StreamReader constructor then throws; the text read is discarded.
			Stream   hdlResStream = hdlAssemb.GetManifestResourceStream(strRes);
			using (StreamReader hdlReader = new StreamReader(hdlResStream))
			{
				// Read the content
				hdlReader.ReadToEnd();
			}
		}
		# endregion
	}
}
