/*
 * Builds the root service container for the upload forms on top of basic client services made from
 * an existing provider. Each service is created and registered in turn, most being given the root
 * container so they can look up services added before them. The filled container is returned to
 * the caller.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using ElvaRia.Library.Components.Client;
using System.Net;

namespace ElvaRia.Upload.Forms.Controller
{
	class ServiceInitializer
	{
        const string HOME_SERVICE_WORKING_DIR = @"ElvaRia\ElvaRia Home Service\";

		public static ServiceContainer GetRootService(IServiceProvider existingService)
		{
			// Uploaded data is cached under CvState.CacheDataDirPath, which is handed to the local
			// cache archiver below.
			string uploadingTempDir = CvState.CacheDataDirPath;

			// Types not registered here are looked up in the basic client provider, which is this
			// container's parent.
			ServiceContainer rootService = new ServiceContainer(ClientServiceProvider.CreateBasicService(existingService));

			VideoFileInfoManager vFileInfoManager = new VideoFileInfoManager(rootService);
			rootService.AddService(typeof(VideoFileInfoManager), vFileInfoManager);

			VideoFileInfoController vFileInfoCtrler = new VideoFileInfoController(rootService);
			rootService.AddService(typeof(VideoFileInfoController), vFileInfoCtrler);

			RecordResolutionResolver vQualityResolver = new RecordResolutionResolver(rootService);
			rootService.AddService(typeof(RecordResolutionResolver), vQualityResolver);

			// A new GUID is appended to the working directory, so each root container gets its own
			// temp folder.
			CvTempFileController tempFileCtrler = new CvTempFileController(HOME_SERVICE_WORKING_DIR + Guid.NewGuid().ToString());
			rootService.AddService(typeof(CvTempFileController), tempFileCtrler);

			CvCalculator calculator = new CvCalculator();
			rootService.AddService(typeof(CvCalculator), calculator);

			CvHomeUser hdlUser = new CvHomeUser();
			rootService.AddService(typeof(CvHomeUser), hdlUser);

			CvHomeCalculator homeCalculator = new CvHomeCalculator(hdlUser);
			rootService.AddService(typeof(CvHomeCalculator), homeCalculator);

			// The proxy comes from the home user and is registered only when set; the admin object
			// gets the same value, null included.
			IWebProxy hdlProxy = hdlUser.Proxy;
			if (hdlProxy != null)
			{
				rootService.AddService(typeof(IWebProxy), hdlProxy);
			}

			CvHomeAdmin hdlCvAdmin = new CvHomeAdmin() { Proxy = hdlProxy };
			rootService.AddService(typeof(CvHomeAdmin), hdlCvAdmin);

			CvImageConverter imgConverter = new CvImageConverter(rootService);
			rootService.AddService(typeof(CvImageConverter), imgConverter);

            FileSyncController fileSyncCtrler = new FileSyncController(rootService);
            rootService.AddService(typeof(FileSyncController), fileSyncCtrler);

            FileSyncManager fileSyncManager = new FileSyncManager(rootService);
            rootService.AddService(typeof(FileSyncManager), fileSyncManager);

            RecordSyncManager recordSyncManager = new RecordSyncManager(rootService);
            rootService.AddService(typeof(RecordSyncManager), recordSyncManager);

            var categorySyncManager = new CategorySyncManager(rootService);
            rootService.AddService(typeof(CategorySyncManager), categorySyncManager);

            CvCrypto crypto = new CvCrypto();
            rootService.AddService(typeof(CvCrypto), crypto);

            bool fileEncrypted = true;
            bool moveOriginalFile = true;
            // Registered last, after all the services it can reach through rootService.
            IOnlineDataArchiver localDataCacher = LocalCacheDataArchiverFactory.CreateLocalCacheDataArchiver(rootService, uploadingTempDir, moveOriginalFile, fileEncrypted);
            rootService.AddService(typeof(IOnlineDataArchiver), localDataCacher);

			return rootService;
		}
	}
}
