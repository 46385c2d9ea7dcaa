/*
 * Seeds the Upload service's configuration from the Home service's: the schedule file, the
 * credential, the category cache, the record cache and the sync data, in that order. Update calls
 * one private step per item, and each step has its own try/catch, so a failure in one step leaves
 * the later steps running. Every step except sync data copies only when the Upload side has
 * nothing yet, so existing Upload settings are kept. The category and record steps key their
 * caches by the account that UploadCredentialManager returns, so they depend on the credential
 * step before them and do nothing when no Upload credential exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload
{
    /// <summary>
    /// Used to copy the settings of the Home service to the Upload service.
    /// These are the credential info, category list, record list, and sync-data.
    /// </summary>
    class ConfigurationFileModifier : CvServiceProvider, IServiceUpdater
    {
        #region IServiceUpdater 成员

        /// <summary>
        /// Exceptions from the steps are caught and discarded here as well as inside each step, so
        /// the caller of Update gets no error back.
        /// </summary>
        public void Update()
        {
            try
            {
                this.CopyScheduleConfigureFile();

                // Must run before the category and record copies, because they read the Upload
                // credential that this step may just have written and skip all work when there is
                // none.
                this.CopyHomeCredentiaXml();
                this.CopyHomeCategoryXml();
                this.CopyHomeRecordXml();
                // Sync data is not keyed by account, so this step still does its work when no
                // credential could be copied.
                this.CopyHomeSyncDataXml();
            }
            catch (Exception)
            {
            }
        }

        #endregion

        #region Copy Schedule Settings
        /// <summary>
        /// this is used to copy the settings from the home schedule file to the upload schedule file.
        /// </summary>
        private void CopyScheduleConfigureFile()
        {
            try
            {
                string uploadScheduleFilePath = UploadScheduleWriter.GetScheduleFilePath();
                // The copy happens only when no Upload schedule path is known or no file exists at
                // it, so an existing Upload schedule is not overwritten by this method.
                if (string.IsNullOrEmpty(uploadScheduleFilePath) || !File.Exists(uploadScheduleFilePath))
                {
                    string homeScheduleFilePath = HomeScheduleReader.GetScheduleFilePath();
                    // Without a Home schedule file there is nothing to convert, and the Upload
                    // side stays without a schedule.
                    if (!string.IsNullOrEmpty(homeScheduleFilePath) && File.Exists(homeScheduleFilePath))
                    {
                        HomeScheduleReader homeReader = new HomeScheduleReader();
                        HomeScheduleSettings settings = homeReader.GetScheduleSettings(homeScheduleFilePath);
                        if (settings != null)
                        {
                            // Home settings are converted to the Upload format before writing; a
                            // null result from the Home reader skips the write entirely.
                            UploadScheduleSettings uploadSettings = UploadScheduleWriter.ConvertHomeScheduleSettings(settings);

                            UploadScheduleWriter uploadWriter = new UploadScheduleWriter();
                            ILibraryInfo info = this.GetServiceInType<ILibraryInfo>();
                            string binDirPath = Path.GetDirectoryName(homeScheduleFilePath);
                            // The new file sits next to the Home schedule: a Home file at
                            // C:\Svc\bin\HomeSchedule.xml gives
                            // C:\Svc\bin\ElvaRiaUploadSchedule.xml. Path.GetDirectoryName drops
                            // the trailing separator, so the format adds the backslash back.
                            uploadScheduleFilePath = String.Format("{0}\\{1}", binDirPath, "ElvaRiaUploadSchedule.xml");
                            uploadWriter.SetScheduleSettings(uploadSettings, uploadScheduleFilePath);

                            // The path is registered only after the file has been written, so a
                            // write that throws leaves no path recorded.
                            UploadScheduleWriter.SetScheduleFilePath(uploadScheduleFilePath);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Copy Credential Data

        /// <summary>
        /// This is used to copy the credential info from the Home service to the Upload service.
        /// </summary>
        private void CopyHomeCredentiaXml()
        {
            try
            {
                using (UploadCredentialManager uploadManager = new UploadCredentialManager())
                {
                    // Each helper gets its own child container, and any lookup the child cannot
                    // answer falls back to this object's Services.
                    uploadManager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                    // A null result means the Upload side has no complete credential: the file is
                    // missing or fails to load, or its user name or password is missing or empty.
                    // Only in that case is Home consulted.
                    AccountInfo uploadInfo = uploadManager.GetCredential();
                    if (uploadInfo == null)
                    {
                        using (HomeCredentialReader reader = new HomeCredentialReader())
                        {
                            reader.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                            uploadInfo = reader.GetCredential();
                        }

                        // An incomplete Home credential also comes back null and leaves the Upload
                        // file untouched.
                        if (uploadInfo != null)
                        {
                            // The Home reader returns the password decrypted, and SetCredential
                            // encrypts it again before storing it.
                            uploadManager.SetCredential(uploadInfo);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Copy Category List
        private void CopyHomeCategoryXml()
        {
            try
            {
                using (UploadCredentialManager credentialManager = new UploadCredentialManager())
                {
                    credentialManager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                    AccountInfo info = credentialManager.GetCredential();
                    if (info != null)
                    {
                        using (UploadCategoryCacheManager uploadManager = new UploadCategoryCacheManager())
                        {
                            uploadManager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                            // The category cache is per account: its path comes from the Upload
                            // user, and the copy runs only when that file is absent.
                            string uploadFilePath = uploadManager.GetCategoryInfoFilePath(info);
                            if (!File.Exists(uploadFilePath))
                            {
                                using (HomeCategoryCacheReader reader = new HomeCategoryCacheReader())
                                {
                                    reader.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                                    List<CvLibraryCategory> categoryList = reader.GetCategoryInfo(info);
                                    // An empty list is treated like no list, so no category file
                                    // is created and a later run tries the copy again.
                                    if (categoryList != null && categoryList.Count > 0)
                                    {
                                        uploadManager.SetCategoryInfo(info, categoryList);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Copy Record List
        private void CopyHomeRecordXml()
        {
            try
            {
                using (UploadCredentialManager credentialManager = new UploadCredentialManager())
                {
                    credentialManager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                    AccountInfo info = credentialManager.GetCredential();
                    if (info != null)
                    {
                        using (UploadRecordCacheManager uploadManager = new UploadRecordCacheManager())
                        {
                            uploadManager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                            string uploadDirPath = uploadManager.GetRecordInfoDirPath(info);
                            DirectoryInfo dir = new DirectoryInfo(uploadDirPath);

                            // The copy runs when the account's record directory is missing or has
                            // no files directly in it; a single file of any name there blocks the
                            // copy.
                            if (!dir.Exists || dir.GetFiles().Length == 0)
                            {
                                using (HomeRecordCacheReader reader = new HomeRecordCacheReader())
                                {
                                    reader.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                                    List<CvLibraryRecord> recordList = reader.GetRecordList(info);
                                    // As with categories, an empty Home list writes nothing.
                                    if (recordList != null && recordList.Count > 0)
                                    {
                                        uploadManager.SetRecordList(info, recordList);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Copy Sync-Data List

        private void CopyHomeSyncDataXml()
        {
            try
            {
                // Unlike the other steps, this one does not check existing Upload sync data: any
                // non-null list from Home, even an empty one, goes to the writer on every run.
                using (HomeSyncDataReader reader = new HomeSyncDataReader())
                using (UploadSyncDataWriter writer = new UploadSyncDataWriter())
                {
                    reader.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);
                    writer.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                    List<CvLibraryData> syncDataList = reader.GetSyncDataList();
                    if (syncDataList != null)
                    {
                        writer.SetSyncDataList(syncDataList);
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion
    }
}
