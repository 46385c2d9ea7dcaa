using System;
using System.ComponentModel.Design;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Web.Services.Protocols;
using System.IO;
using System.Threading;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.IPC;
using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace CaptureAndConvertUtility.Net
{
	/// <summary>
	/// Passes progress and message changes to the named pipe as CvUploadMessage objects.
	/// </summary>
	internal class AzureUploadDisplayer : IProgressDisplayer
	{
		private double progress;
		private string message;

		double IProgressDisplayer.Progress {
			get { return progress; }
			set {
				// Exact comparison: setting the same value again sends nothing, and any change
				// sends a message.
				if (progress != value) {
					progress = value;
					SendIpcMessage();
				}
			}
		}

		string IDisplayer.Message {
			get { return message; }
			set {
				if (message != value) {
					message = value;
					SendIpcMessage();
				}
			}
		}

		public IpcUtil IpcManager {
			get;
			set;
		}

		private void SendIpcMessage() {
			// Until a pipe path is set, changes are stored but never sent, and later sends do not
			// replay them.
			if (IpcManager == null || string.IsNullOrEmpty(IpcManager.NamedPipePath)) {
				return;
			}

			// Each message carries both the latest text and the latest progress, so changing one
			// also resends the other.
			var msg = new CvUploadMessage
			           	{
			           		Tag = new CvEventArgs(message, null),
			           		Progress = progress,
			           	};
			IpcManager.SendMessageToPipe(msg);
		}
	}

	/// <summary>
	/// Runs one upload synchronously inside Start. Stop, Abort and WaitForFinish are not supported.
	/// </summary>
	internal class AzureUploadProcessor : CvProcessor, IServiceProvider
	{
		private ServiceContainer services;

		public string SourceFilePath {
			get;
			set;
		}

		public string FileChecksum {
			get;
			set;
		}

		private IpcUtil ipcMgr;
		public string NamedPipePath {
			// ipcMgr is the same instance the displayer holds, so a path set after construction
			// also reaches progress messages.
			get { return ipcMgr.NamedPipePath; }
			set { ipcMgr.NamedPipePath = value; }
		}

		public string UserName {
			get;
			set;
		}

		public string Password {
			get;
			set;
		}

		public DataLocations DataLocation {
			get;
			set;
		}

		public AzureUploadProcessor() {
			services = new ServiceContainer();
			ipcMgr = new IpcUtil();

			var oCalculator = new CvCalculator();
			services.AddService(typeof(CvCalculator), oCalculator);

			var oCvHomeUser = new CvHomeUser();
			services.AddService(typeof(CvHomeUser), oCvHomeUser);

			// IWebProxy is registered only when the user has a proxy, so lookups for it can return
			// null.
			if (oCvHomeUser.Proxy != null)
			{
				services.AddService(typeof(IWebProxy), oCvHomeUser.Proxy);
			}

			var oHome = new CvHomeAdmin();
			// 300000 ms = 5 minutes per web service call.
			oHome.Timeout = CacConstants.HOME_WEB_SERVICE_TIMEOUT;
			services.AddService(typeof(CvHomeAdmin), oHome);

			var displayer = new AzureUploadDisplayer { IpcManager = ipcMgr };
			services.AddService(typeof(IProgressDisplayer), displayer);

			var sync = new FileSyncManager(this);
			services.AddService(typeof(FileSyncManager), sync);
		}

		~AzureUploadProcessor()
		{
			Dispose(false);
		}

		/// <summary>
		/// The service container and everything in it are disposed only on an explicit Dispose, not
		/// from the finalizer.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!Disposed)
			{
				if (disposing)
				{
					if (services != null)
					{
						services.Dispose();
					}
				}
			}

			base.Dispose(disposing);
		}

		public override void Start(object parameter)
		{
			try {
				// Credentials are applied only when both are non-empty. Otherwise CvHomeUser keeps
				// whatever it already holds.
				if (!string.IsNullOrEmpty(UserName) && !string.IsNullOrEmpty(Password)) {
					var user = this.GetService<CvHomeUser>();
					user.UserName = UserName;
					user.Password = Password;
				}

				PutFileToAzure(FileChecksum,SourceFilePath, DataLocation);
			}
			catch (Exception ex) {
				// The caller on the pipe hears of the failure even though the exception is also
				// rethrown to the direct caller.
				ipcMgr.SendEventArgsToPipe(new CvEventArgs {Exception = ex});

				throw ex;
			}
		}

		public override void Stop()
		{
			throw new NotSupportedException();
		}

		public override void Abort()
		{
			throw new NotSupportedException();
		}

		public override void WaitForFinish()
		{
			throw new NotSupportedException();
		}

		public object GetService(Type serviceType)
		{
			if (services == null)
			{
				return null;
			}

			return services.GetService(serviceType);
		}

		private void PutFileToAzure(string checksum,string filePath, DataLocations location) {
			// Handlers are attached before Run so that no event of this run is missed. The
			// uploader is disposed once Run returns.
			using (var uploader = new AzureDataUploader(this)) {
				uploader.ProcedureStarted += uploader_ProcedureStarted;
				uploader.ProcedureAborted += uploader_ProcedureAborted;
				uploader.ProcedureFinished += uploader_ProcedureFinished;
				uploader.Run(checksum, filePath, location);
			}
		}

		/// <summary>
		/// Start events are not forwarded to the pipe.
		/// </summary>
		private void uploader_ProcedureStarted(object sender, EventArgs e) {
		}

		private void uploader_ProcedureAborted(object sender, EventArgs e) {
			OnProcedureAborted(e);
			try
			{
				ipcMgr.SendEventArgsToPipe(e);

				// Only CvEventArgs are logged. Other args are only forwarded.
				var pe = e as CvEventArgs;
				if (pe != null) {
					LoggerManager<CvLogger>.RecordMessage(pe.Exception, pe.Message,
					                                            "{C4A0B612-D256-436A-AABC-0D3B54C88E64}");
				}
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{60CF190C-E840-4C9A-A173-56D313EE9A72}");
			}
		}

		private void uploader_ProcedureFinished(object sender, EventArgs e) {
			try
			{
				// The online status is saved before completion is reported. If saving throws, no
				// completion message is sent and the error is only logged.
				UpdateFileOnlineStatus();

				// Args that cannot go over the pipe are replaced by a fixed text. The displayer
				// sends it only if it differs from its current message.
				if (e == null || !(e is ISerializable))
				{
					this.GetService<IProgressDisplayer>().Message = "Upload completed.";
				}
				else
				{
					ipcMgr.SendEventArgsToPipe(e);
				}
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null,
				                                        "{D8046C10-B6C9-4fee-9ED8-635C758615D2}");
			}
		}

		private void UpdateFileOnlineStatus() {
			var sync = this.GetService<FileSyncManager>();
			var checksum = FileChecksum;
			var location = DataLocation;
			sync.SaveDataSyncInfoToXml(checksum, location);
		}
	}

	#region Obsoleted
#if OBSOLETE_UPLOADER // Uploader and PutInfo are in no library; nothing uses CvUploadProcessor.

	/// <summary>
	/// Marked as an error, so any use of this type fails to compile.
	/// </summary>
	[Obsolete("Use AzureUploadProcessor instead.", true)]
	internal class CvUploadProcessor : CvProcessor, IServiceProvider
	{
		private ServiceContainer services;
		private string strSrcFilePath;
		private string strFileChecksum;
		private string strNamedPipePath;
		private double? intUploadProgress;
		private CvHomeUser user;
		private Uploader uploader;

		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
			{
				return services.GetService(serviceType);
			}
			else
			{
				return null;
			}
		}

		public string SourceFilePath
		{
			get { return strSrcFilePath; }
			// Stored as a full path. Null becomes empty.
			set { strSrcFilePath = value == null ? string.Empty : Path.GetFullPath(value); }
		}

		public string FileChecksum
		{
			get { return strFileChecksum; }
			// Null becomes empty, and an empty checksum makes GetUploadInfo compute one from the
			// file.
			set { strFileChecksum = value == null ? string.Empty : value.Trim(); }
		}
		public string NamedPipePath
		{
			get { return strNamedPipePath; }
			set { strNamedPipePath = value == null ? string.Empty : value.Trim(); }
		}

		public string UserName { get; set; }
		public string Password { get; set; }

		public DataLocations DataLocation
		{
			get; set;
		}

		public CvUploadProcessor() : base()
		{
			services = new ServiceContainer();
			strSrcFilePath = string.Empty;
			user = new CvHomeUser();
			uploader = null;
		}

		~CvUploadProcessor()
		{
			Dispose(false);
		}

		protected override void Dispose(bool disposing)
		{
			// The uploader is stopped and the user disposed whether or not Dispose was called
			// explicitly.
			if (!Disposed)
			{
				DisposeUploader();

				if (user != null)
				{
					user.Dispose();
				}

				strSrcFilePath = null;
			}

			base.Dispose(disposing);
		}

		/// <summary>
		/// Stop runs first so the transfer has ended before the uploader is disposed. The field is
		/// cleared even if disposal throws.
		/// </summary>
		private void DisposeUploader()
		{
			try
			{
				Stop();
				if (uploader != null)
				{
					uploader.Dispose();
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{C6365F51-53B9-420f-95D0-E85CA5F4BCBB}");
			}
			finally
			{
				uploader = null;
			}
		}

		public override void Start(object parameter)
		{
			try
			{
				// Order matters: the upload URL and headers must exist before the uploader is
				// built and started.
				PutInfo oInfo = GetUploadInfo();
				InitializeUploader(oInfo);
				if (uploader != null)
				{
					uploader.StartUploadFile(strSrcFilePath, oInfo.Url);
					uploader.WaitForUploadFinish();
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{47DF5848-F418-447f-8067-9D989AF84910}");
			}
		}

		public override void Stop()
		{
			try
			{
				if (uploader != null)
				{
					// Waits for the transfer to end before unhooking, so its final events are
					// still handled.
					uploader.StopUploadFile();
					uploader.WaitForUploadFinish();
					uploader.MessageReceived -= new EventHandler(Uploader_MessageReceived);
					uploader.UploadAborted -= new EventHandler(Uploader_UploadAborted);
					uploader.UploadFinished -= new EventHandler(Uploader_UploadFinished);
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{A83FAB41-73BC-4e7f-8EFC-833B1D8CA464}");
			}
		}

		public override void Abort()
		{
			Stop();
		}

		public override void WaitForFinish()
		{
			if (uploader != null)
			{
				uploader.WaitForUploadFinish();
			}
		}

		private PutInfo GetUploadInfo()
		{
			// Without a supplied checksum, the file's MD5 is used.
			if (string.IsNullOrEmpty(strFileChecksum))
			{
				using (CvCalculator oCal = new CvCalculator())
				{
					strFileChecksum = oCal.MD5CalcFile(strSrcFilePath);
				}
			}

			using (CvHomeAdmin oHome = new CvHomeAdmin())
			{
				if (user != null && user.Proxy != null)
				{
					oHome.Proxy = user.Proxy;
				}

				oHome.Timeout = CacConstants.HOME_WEB_SERVICE_TIMEOUT;

				string strAdminUserName = string.Empty;
				string strAdminPassword = string.Empty;
				DataLocations location = DataLocation;
				FileInfo fInfo = new FileInfo(strSrcFilePath);
				long fileLength = fInfo.Length;

				// Explicit credentials win when both are non-null, and empty strings count. They
				// are also used when there is no user object.
				if ((UserName != null && Password != null) || user == null)
				{
					LoggerManager<CvLogger>.RecordMessage(null, String.Format("New: {0}", UserName), "{A7AC1AEA-3910-4D42-B46A-8848E78546CF}");
					strAdminUserName = UserName;
					strAdminPassword = Password;
				}
				else
				{
					strAdminUserName = user.UserName;
					strAdminPassword = user.Password;
				}

				var strExtension = Path.GetExtension(strSrcFilePath).ToLower();
				// The extension is lowercased, so ".WMV" keeps the default location. "clip.MP4"
				// gives ".mp4", which maps to CvMp4. An explicitly set location is never changed.
				if (strExtension != ".wmv" && location == default(DataLocations))
				{
					location = DataLocations.CvMp4;
				}

				return oHome.SyncLybraryServerVideoUploadLocationV2InThread(strAdminUserName, strAdminPassword,
					strFileChecksum, location, fileLength);
			}
		}

		private void InitializeUploader(PutInfo uploadInfo)
		{
			// With any part missing, nothing is changed and Start finds whatever uploader was
			// there before.
			if (uploadInfo != null && uploadInfo.Headers != null && uploadInfo.Url != null)
			{
				Stop();

				// An empty URL means the server returned no target. The caller is told and no new
				// uploader is built.
				if (uploadInfo.Url.Length == 0)
				{
					SendEventArgsToPipe(new CvEventArgs { Message = "Cannot get file upload url. File may have been uploaded." });

					LoggerManager<CvLogger>.RecordMessage(null, "Cannot get file upload url. File may have been uploaded.", "{FC001862-2B90-4cf3-B16A-71B36F8B7E67}");

					return;
				}

				uploader = new Uploader();
				uploader.MessageReceived += new EventHandler(Uploader_MessageReceived);
				uploader.UploadAborted += new EventHandler(Uploader_UploadAborted);
				uploader.UploadFinished += new EventHandler(Uploader_UploadFinished);

				// A header that cannot be added is logged and skipped, and the upload goes on
				// without it.
				foreach (Header oHdl in uploadInfo.Headers)
				{
					try
					{
						uploader.Headers.Add(oHdl.Key, oHdl.Value);
					}
					catch (ThreadAbortException ex)
					{
						throw ex;
					}
					catch (Exception ex)
					{
						LoggerManager<CvLogger>.RecordMessage(ex, null, "{27F98D08-A8D7-4ffc-8659-9244B4723563}");
					}
				}

				uploader.Proxy = user.Proxy;
				// The body is buffered and not chunked, so the request is sent with a known
				// length.
				uploader.UploadMethodName = "PUT";
				uploader.AllowWriteStreamBuffering = true;
				uploader.SendChunked = false;
				uploader.WebRequestKeepAlive = true;
			}
		}

		private void SendMessageToPipe(CvUploadMessage lpHdlUploadMsg)
		{
			MemoryStream fsMemStream = null;
			NamedPipeClient oPipeClient = null;
			try
			{
				if (strNamedPipePath != null && strNamedPipePath.Length > 0)
				{
					fsMemStream = SerializeDataToStream(lpHdlUploadMsg);
					if (fsMemStream != null)
					{
						// A new pipe connection is opened per message and closed in the finally
						// block.
						oPipeClient = new NamedPipeClient(strNamedPipePath);
						// Serialize leaves the position at the end, so writing starts from offset
						// 0 of the beginning.
						oPipeClient.BeginWrite(fsMemStream, 0, SeekOrigin.Begin);
						oPipeClient.EndWrite();
					}
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{20DBB638-570B-4f4c-BD04-E4AD7787D63D}");
			}
			finally
			{
				if (oPipeClient != null)
				{
					oPipeClient.Dispose();
				}

				if (fsMemStream != null)
				{
					fsMemStream.Close();
				}
			}
		}

		private MemoryStream SerializeDataToStream(object lpHdlObj)
		{
			// The stream is closed here only on failure. On success the caller owns and closes it.
			bool blnOk = false;
			MemoryStream fsMemStream = null;
			try
			{
				BinaryFormatter oFormatter = new BinaryFormatter();
				fsMemStream = new MemoryStream();
				oFormatter.Serialize(fsMemStream, lpHdlObj);

				blnOk = true;

				return fsMemStream;
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{31FBAF24-D460-41de-B594-B30C108F4C10}");
				return null;
			}
			finally
			{
				if (!blnOk && fsMemStream != null)
				{
					fsMemStream.Close();
				}
			}
		}

		private void Uploader_MessageReceived(object sender, EventArgs e)
		{
			try
			{
				// A changed progress is sent as a number. Anything else, including an unchanged
				// progress, is forwarded as event args.
				if (uploader.Progress != null &&
                    uploader.Progress != intUploadProgress)
				{
					intUploadProgress = uploader.Progress;
					SendMessageToPipe(new CvUploadMessage
                    {
                        Progress = intUploadProgress.Value
                    });
				}
				else
				{
					SendEventArgsToPipe(e);
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{BF30A2CD-C318-4c60-A6CC-5CF053F1A951}");
			}
		}

		private void Uploader_UploadAborted(object sender, EventArgs e)
		{
			try
			{
				SendEventArgsToPipe(e);
				// Blocks the thread that raised the abort event for 5 seconds after the abort is
				// forwarded.
				Thread.Sleep(5000);
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{12FE40D9-2D8D-4b6b-A172-DFB4C9CA2114}");
			}
		}

		private void Uploader_UploadFinished(object sender, EventArgs e)
		{
			try
			{
				UpdateFileOnlineStatus();

				if (e == null || !(e is ISerializable))
				{
					SendEventArgsToPipe(new CvEventArgs { Message = "Upload completed."});
				}
				else
				{
					SendEventArgsToPipe(e);
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{D8046C10-B6C9-4fee-9ED8-635C758615D2}");
			}
		}

		private void SendEventArgsToPipe(EventArgs e)
		{
			try
			{
				if (e == null)
				{
					return;
				}

				ISerializable oSer = null;
				// A CvEventArgs holding an exception sends the exception itself. Args that are
				// neither CvEventArgs nor ISerializable are dropped.
				if (e is CvEventArgs)
				{
					CvEventArgs p = (CvEventArgs)e;
					if (p.Exception != null && p.Exception != null)
					{
						oSer = p.Exception;
					}
					else
					{
						oSer = p;
					}
				}
				else if (e is ISerializable)
				{
					oSer = (ISerializable)e;
				}

				if (oSer != null)
				{
					SendMessageToPipe(new CvUploadMessage { Tag = oSer });
				}
			}
			catch (ThreadAbortException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{4579A224-8246-4a42-B004-EE82FC4356E1}");
			}
		}

		/// <summary>
		/// The server is told first, then local sync info is saved. If the server call throws,
		/// nothing is saved locally.
		/// </summary>
		private void UpdateFileOnlineStatus()
		{
			using (CvHomeAdmin oHome = new CvHomeAdmin())
			{
				if (user != null && user.Proxy != null)
				{
					oHome.Proxy = user.Proxy;
				}

				oHome.Timeout = CacConstants.HOME_WEB_SERVICE_TIMEOUT;
				string strAdminUserName = string.Empty;
				string strAdminPassword = string.Empty;
				string strChecksum = strFileChecksum;
				DataLocations location = DataLocation;

				if ((UserName != null && Password != null) || user == null)
				{
					LoggerManager<CvLogger>.RecordMessage(null, String.Format("New: {0}", UserName), "{A7AC1AEA-3910-4D42-B46A-8848E78546CF}");
					strAdminUserName = UserName;
					strAdminPassword = Password;
				}
				else
				{
					strAdminUserName = user.UserName;
					strAdminPassword = user.Password;
				}

				oHome.SyncLybraryServerVideoUploadConfirmInThread(strAdminUserName, strAdminPassword, strChecksum, location);
			}

			SaveDataSyncInfo();
		}

		private void SaveDataSyncInfo()
		{
			string checksum = strFileChecksum;
			DataLocations location = DataLocation; 

			var mgr = this.GetService<FileSyncManager>();
			mgr.SaveDataSyncInfoToXml(checksum, location);
		}
	}

#endif
	#endregion
}
