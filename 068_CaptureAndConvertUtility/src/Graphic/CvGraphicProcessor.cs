/*
 * Converts one image file by calling a public CvImageConverter method chosen by name at run time,
 * passing it the source and destination paths. The constructor registers a temp file controller
 * and the converter in a service container. The converter receives this object as its service
 * provider. Start does all the work synchronously, so Stop, Abort and WaitForFinish have nothing
 * to do.
 */
using System;
using System.Reflection;
using System.IO;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace CaptureAndConvertUtility.Graphic
{
	internal class CvGraphicProcessor : CvProcessor, IServiceProvider
	{
		private ServiceContainer services;
		private string strSrcFilePath;
		private string strDesFilePath;
		private string strMethodName;

		public object GetService(Type serviceType)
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
			set { strSrcFilePath = value; }
		}

		public string DestinationImageFilePath
		{
			get { return strDesFilePath; }
			set { strDesFilePath = value; }
		}

		public string MethodName
		{
			get { return strMethodName; }
			set { strMethodName = value; }
		}

		internal CvGraphicProcessor()
		{
			strSrcFilePath = string.Empty;
			strDesFilePath = string.Empty;
			strMethodName = string.Empty;

			this.services = new ServiceContainer(null);
			// Each processor gets its own temp folder path ending in a new GUID, so two instances
			// do not share one.
			CvTempFileController oTempFileController = new CvTempFileController(@"ElvaRia\ElvaRia Online\Upload Service\" + Guid.NewGuid().ToString());
			this.services.AddService(typeof(CvTempFileController), oTempFileController);
			// The converter gets this object, and its GetService calls are answered from the same
			// container.
			CvImageConverter oImageConverter = new CvImageConverter(this);
			this.services.AddService(typeof(CvImageConverter), oImageConverter);
		}

		~CvGraphicProcessor()
		{
			Dispose(false);
		}

		protected override void Dispose(bool disposing)
		{
			if (!Disposed)
			{
				if (disposing)
				{
					try
					{
						// Exceptions from disposing the registered services are swallowed, so
						// base.Dispose still runs.
						this.services.Dispose();
					}
					catch { }
				}
			}

			base.Dispose(disposing);
		}

		public override void Start(object parameter)
		{
			object[] objParam = null;
			try
			{
				// Every failure in Start, including these checks, is logged and reported through
				// ProcedureAborted; none is thrown to the caller.
				if (strMethodName == null || strMethodName.Length == 0)
				{
					throw new Exception("No method name is provided");
				}

				if (strSrcFilePath == null || strSrcFilePath.Length == 0)
				{
					throw new Exception("No source file is provided.");
				}

				if (!File.Exists(strSrcFilePath))
				{
					throw new FileNotFoundException(string.Format("Cannot find source file. File: {0}", strSrcFilePath));
				}

				if (strDesFilePath == null || strDesFilePath.Length == 0)
				{
					throw new Exception("No destination file is provided.");
				}

				// The destination is removed before the conversion runs, so even a failed
				// conversion leaves no earlier destination file behind.
				CvFileController.DeleteFileIfExists(strDesFilePath);

				objParam = new object[] { strSrcFilePath, strDesFilePath };
				// The lookup finds only a public method with exactly this name, and that method
				// must take the source path and then the destination path. Any other name makes
				// the Invoke line fail, and the catch below reports it.
				MethodInfo method = typeof(CvImageConverter).GetMethod(strMethodName);
				CvImageConverter oImageConverter = this.GetService<CvImageConverter>();
				method.Invoke(oImageConverter, objParam);
			}
			catch (Exception ex)
			{
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{85131109-58C0-44ab-B0B1-FFB1E2E9CC5A}");
				OnProcedureAborted(new CvEventArgs(null, ex));
			}
		}

		public override void Stop()
		{
		}

		public override void Abort()
		{
			Stop();
		}

		public override void WaitForFinish()
		{
		}
	}
}
