using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.au.com.elvaria.home
{
    [GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [WebServiceBinding(Name = "wsAdminSoap", Namespace = ServiceNamespace)]
    [XmlInclude(typeof(Id))]
    public class wsAdmin : SoapHttpClientProtocol
    {
        private const string ServiceNamespace = "http://videolibrary.example/";

        private SendOrPostCallback DecodeTicketOperationCompleted;
        private SendOrPostCallback GenerateTicketOperationCompleted;
        private SendOrPostCallback UploadRollXlOperationCompleted;
        private SendOrPostCallback GetVideoListOperationCompleted;
        private SendOrPostCallback GetPagedVideoListOperationCompleted;
        private SendOrPostCallback GetVideoLinkOperationCompleted;
        private SendOrPostCallback GetEmbeddedVideoLinkOperationCompleted;
        private SendOrPostCallback GetVideoLinkIdForPrimaryOperationCompleted;
        private SendOrPostCallback UploadUsersForLibraryOperationCompleted;
        private SendOrPostCallback GetUsersForLibraryOperationCompleted;
        private SendOrPostCallback SecuritySettingsForLibraryCacheOperationCompleted;
        private SendOrPostCallback SecuritySettingsForLibraryOperationCompleted;
        private SendOrPostCallback UpdateCustomerCreditsHoursForCentralOperationCompleted;
        private SendOrPostCallback UpdateCustomerStorageHoursForCentralOperationCompleted;
        private SendOrPostCallback GetCustomerLicenceForCentralOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDb_TestUploadOperationCompleted;
        private SendOrPostCallback GetLinksForMasterContentOperationCompleted;
        private SendOrPostCallback FullReSync_ForceOnlineFullReImportOperationCompleted;
        private SendOrPostCallback FullReSync_ForceOnlineFullReImportv2OperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbUpdateCategories_testOperationCompleted;
        private SendOrPostCallback ManualOnlineUpdateOperationCompleted;
        private SendOrPostCallback GetVideoLinkIdForLibraryOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbDeleteVideosById_TestOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbMovedVideos_testOperationCompleted;
        private SendOrPostCallback SyncLybraryServerGetUploadedVideosOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadRequestOperationCompleted;
        private SendOrPostCallback SyncLybraryServerVideoUploadLocationOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadRequestWithChapterOperationCompleted;
        private SendOrPostCallback SyncLybraryServerVideoUploadLocationAzureOperationCompleted;
        private SendOrPostCallback SyncLybraryServerVideoUploadConfirmAzureOperationCompleted;
        private SendOrPostCallback GetVideoLinkIdForLibraryAzureOperationCompleted;
        private SendOrPostCallback GetVideoLinkIdExistingForLibraryAzureOperationCompleted;
        private SendOrPostCallback FullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted;
        private SendOrPostCallback CopyContentContentOperationCompleted;
        private SendOrPostCallback SyncLybraryServerVideoUploadLocationToAzureOperationCompleted;
        private SendOrPostCallback GetVideoLinkForLibraryOperationCompleted;
        private SendOrPostCallback GetEmbeddedVideoLinkForLibraryOperationCompleted;
        private SendOrPostCallback ValidateAccountForLibraryOperationCompleted;
        private SendOrPostCallback GetCustomerInfoOperationCompleted;
        private SendOrPostCallback SecuritySettingsForLibraryV2OperationCompleted;
        private SendOrPostCallback UpdateCustomerForCentralOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbAddVideosOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbDeleteVideosOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbDeleteVideosByIdOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbUpdateCategoriesOperationCompleted;
        private SendOrPostCallback SyncLybraryServerDbMovedVideosOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadResourceCheckOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadResourceOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadChapterThumbnailCheckOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadChapterThumbnailOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadCoverImageCheckOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadCoverImageOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadCoverImageCheckV2OperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadCoverImageV2OperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadSubtitleCheckOperationCompleted;
        private SendOrPostCallback SyncLybraryServerUploadSubtitleOperationCompleted;
        private SendOrPostCallback FullReSync_GetServerCurrentTimeOperationCompleted;
        private SendOrPostCallback FullReSync_GetSendCategoryStructureUpdateOperationCompleted;
        private SendOrPostCallback FullReSync_DeleteVideosPriorToDateOperationCompleted;
        private SendOrPostCallback SanityOperationCompleted;
        private SendOrPostCallback GetPartialDataPutInfoToAzureOperationCompleted;
        private SendOrPostCallback CommitPartialDataPutToAzureOperationCompleted;
        private SendOrPostCallback IsDataAvailableInAzureOperationCompleted;
        private SendOrPostCallback GetVideoLinkFromAzureOperationCompleted;
        private SendOrPostCallback GetEmbeddedVideoLinkFromAzureOperationCompleted;
        private SendOrPostCallback GetPartialDataUploadInfoOperationCompleted;
        private SendOrPostCallback CommitAllPartialDataToCloudOperationCompleted;
        private SendOrPostCallback InitiateUploadOperationCompleted;
        private SendOrPostCallback GetPartUploadInfoOperationCompleted;
        private SendOrPostCallback CompleteUploadOperationCompleted;
        private bool useDefaultCredentialsSetExplicitly;

        public wsAdmin()
        {
            Url = ElvaRia.Upload.Components.Properties.Settings.Default.ElvaRia_Upload_Components_au_com_elvaria_home_wsAdmin;
            if (IsLocalFileSystemWebService(Url))
            {
                UseDefaultCredentials = true;
                useDefaultCredentialsSetExplicitly = false;
                return;
            }
            useDefaultCredentialsSetExplicitly = true;
        }

        public new string Url
        {
            get { return base.Url; }
            set
            {
                if (IsLocalFileSystemWebService(base.Url) && !useDefaultCredentialsSetExplicitly && !IsLocalFileSystemWebService(value))
                {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }

        public new bool UseDefaultCredentials
        {
            get { return base.UseDefaultCredentials; }
            set
            {
                base.UseDefaultCredentials = value;
                useDefaultCredentialsSetExplicitly = true;
            }
        }

        public event DecodeTicketCompletedEventHandler DecodeTicketCompleted;
        public event GenerateTicketCompletedEventHandler GenerateTicketCompleted;
        public event UploadRollXlCompletedEventHandler UploadRollXlCompleted;
        public event GetVideoListCompletedEventHandler GetVideoListCompleted;
        public event GetPagedVideoListCompletedEventHandler GetPagedVideoListCompleted;
        public event GetVideoLinkCompletedEventHandler GetVideoLinkCompleted;
        public event GetEmbeddedVideoLinkCompletedEventHandler GetEmbeddedVideoLinkCompleted;
        public event GetVideoLinkIdForPrimaryCompletedEventHandler GetVideoLinkIdForPrimaryCompleted;
        public event UploadUsersForLibraryCompletedEventHandler UploadUsersForLibraryCompleted;
        public event GetUsersForLibraryCompletedEventHandler GetUsersForLibraryCompleted;
        public event SecuritySettingsForLibraryCacheCompletedEventHandler SecuritySettingsForLibraryCacheCompleted;
        public event SecuritySettingsForLibraryCompletedEventHandler SecuritySettingsForLibraryCompleted;
        public event UpdateCustomerCreditsHoursForCentralCompletedEventHandler UpdateCustomerCreditsHoursForCentralCompleted;
        public event UpdateCustomerStorageHoursForCentralCompletedEventHandler UpdateCustomerStorageHoursForCentralCompleted;
        public event GetCustomerLicenceForCentralCompletedEventHandler GetCustomerLicenceForCentralCompleted;
        public event SyncLybraryServerDbCompletedEventHandler SyncLybraryServerDbCompleted;
        public event SyncLybraryServerDb_TestUploadCompletedEventHandler SyncLybraryServerDb_TestUploadCompleted;
        public event GetLinksForMasterContentCompletedEventHandler GetLinksForMasterContentCompleted;
        public event FullReSync_ForceOnlineFullReImportCompletedEventHandler FullReSync_ForceOnlineFullReImportCompleted;
        public event FullReSync_ForceOnlineFullReImportv2CompletedEventHandler FullReSync_ForceOnlineFullReImportv2Completed;
        public event SyncLybraryServerDbUpdateCategories_testCompletedEventHandler SyncLybraryServerDbUpdateCategories_testCompleted;
        public event ManualOnlineUpdateCompletedEventHandler ManualOnlineUpdateCompleted;
        public event GetVideoLinkIdForLibraryCompletedEventHandler GetVideoLinkIdForLibraryCompleted;
        public event SyncLybraryServerDbDeleteVideosById_TestCompletedEventHandler SyncLybraryServerDbDeleteVideosById_TestCompleted;
        public event SyncLybraryServerDbMovedVideos_testCompletedEventHandler SyncLybraryServerDbMovedVideos_testCompleted;
        public event SyncLybraryServerGetUploadedVideosCompletedEventHandler SyncLybraryServerGetUploadedVideosCompleted;
        public event SyncLybraryServerUploadRequestCompletedEventHandler SyncLybraryServerUploadRequestCompleted;
        public event SyncLybraryServerVideoUploadLocationCompletedEventHandler SyncLybraryServerVideoUploadLocationCompleted;
        public event SyncLybraryServerUploadRequestWithChapterCompletedEventHandler SyncLybraryServerUploadRequestWithChapterCompleted;
        public event SyncLybraryServerVideoUploadLocationAzureCompletedEventHandler SyncLybraryServerVideoUploadLocationAzureCompleted;
        public event SyncLybraryServerVideoUploadConfirmAzureCompletedEventHandler SyncLybraryServerVideoUploadConfirmAzureCompleted;
        public event GetVideoLinkIdForLibraryAzureCompletedEventHandler GetVideoLinkIdForLibraryAzureCompleted;
        public event GetVideoLinkIdExistingForLibraryAzureCompletedEventHandler GetVideoLinkIdExistingForLibraryAzureCompleted;
        public event FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventHandler FullReSync_GetSendCategoryStructureUpdate_TestCompleted;
        public event CopyContentContentCompletedEventHandler CopyContentContentCompleted;
        public event SyncLybraryServerVideoUploadLocationToAzureCompletedEventHandler SyncLybraryServerVideoUploadLocationToAzureCompleted;
        public event GetVideoLinkForLibraryCompletedEventHandler GetVideoLinkForLibraryCompleted;
        public event GetEmbeddedVideoLinkForLibraryCompletedEventHandler GetEmbeddedVideoLinkForLibraryCompleted;
        public event ValidateAccountForLibraryCompletedEventHandler ValidateAccountForLibraryCompleted;
        public event GetCustomerInfoCompletedEventHandler GetCustomerInfoCompleted;
        public event SecuritySettingsForLibraryV2CompletedEventHandler SecuritySettingsForLibraryV2Completed;
        public event UpdateCustomerForCentralCompletedEventHandler UpdateCustomerForCentralCompleted;
        public event SyncLybraryServerDbAddVideosCompletedEventHandler SyncLybraryServerDbAddVideosCompleted;
        public event SyncLybraryServerDbDeleteVideosCompletedEventHandler SyncLybraryServerDbDeleteVideosCompleted;
        public event SyncLybraryServerDbDeleteVideosByIdCompletedEventHandler SyncLybraryServerDbDeleteVideosByIdCompleted;
        public event SyncLybraryServerDbUpdateCategoriesCompletedEventHandler SyncLybraryServerDbUpdateCategoriesCompleted;
        public event SyncLybraryServerDbMovedVideosCompletedEventHandler SyncLybraryServerDbMovedVideosCompleted;
        public event SyncLybraryServerUploadResourceCheckCompletedEventHandler SyncLybraryServerUploadResourceCheckCompleted;
        public event SyncLybraryServerUploadResourceCompletedEventHandler SyncLybraryServerUploadResourceCompleted;
        public event SyncLybraryServerUploadChapterThumbnailCheckCompletedEventHandler SyncLybraryServerUploadChapterThumbnailCheckCompleted;
        public event SyncLybraryServerUploadChapterThumbnailCompletedEventHandler SyncLybraryServerUploadChapterThumbnailCompleted;
        public event SyncLybraryServerUploadCoverImageCheckCompletedEventHandler SyncLybraryServerUploadCoverImageCheckCompleted;
        public event SyncLybraryServerUploadCoverImageCompletedEventHandler SyncLybraryServerUploadCoverImageCompleted;
        public event SyncLybraryServerUploadCoverImageCheckV2CompletedEventHandler SyncLybraryServerUploadCoverImageCheckV2Completed;
        public event SyncLybraryServerUploadCoverImageV2CompletedEventHandler SyncLybraryServerUploadCoverImageV2Completed;
        public event SyncLybraryServerUploadSubtitleCheckCompletedEventHandler SyncLybraryServerUploadSubtitleCheckCompleted;
        public event SyncLybraryServerUploadSubtitleCompletedEventHandler SyncLybraryServerUploadSubtitleCompleted;
        public event FullReSync_GetServerCurrentTimeCompletedEventHandler FullReSync_GetServerCurrentTimeCompleted;
        public event FullReSync_GetSendCategoryStructureUpdateCompletedEventHandler FullReSync_GetSendCategoryStructureUpdateCompleted;
        public event FullReSync_DeleteVideosPriorToDateCompletedEventHandler FullReSync_DeleteVideosPriorToDateCompleted;
        public event SanityCompletedEventHandler SanityCompleted;
        public event GetPartialDataPutInfoToAzureCompletedEventHandler GetPartialDataPutInfoToAzureCompleted;
        public event CommitPartialDataPutToAzureCompletedEventHandler CommitPartialDataPutToAzureCompleted;
        public event IsDataAvailableInAzureCompletedEventHandler IsDataAvailableInAzureCompleted;
        public event GetVideoLinkFromAzureCompletedEventHandler GetVideoLinkFromAzureCompleted;
        public event GetEmbeddedVideoLinkFromAzureCompletedEventHandler GetEmbeddedVideoLinkFromAzureCompleted;
        public event GetPartialDataUploadInfoCompletedEventHandler GetPartialDataUploadInfoCompleted;
        public event CommitAllPartialDataToCloudCompletedEventHandler CommitAllPartialDataToCloudCompleted;
        public event InitiateUploadCompletedEventHandler InitiateUploadCompleted;
        public event GetPartUploadInfoCompletedEventHandler GetPartUploadInfoCompleted;
        public event CompleteUploadCompletedEventHandler CompleteUploadCompleted;

        [SoapDocumentMethod(ServiceNamespace + "DecodeTicket", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string DecodeTicket(string Ticket) => (string)Invoke("DecodeTicket", new object[] { Ticket })[0];

        public void DecodeTicketAsync(string Ticket) => DecodeTicketAsync(Ticket, null);

        public void DecodeTicketAsync(string Ticket, object userState)
        {
            if (DecodeTicketOperationCompleted == null) DecodeTicketOperationCompleted = OnDecodeTicketOperationCompleted;
            InvokeAsync("DecodeTicket", new object[] { Ticket }, DecodeTicketOperationCompleted, userState);
        }

        private void OnDecodeTicketOperationCompleted(object arg)
        {
            if (DecodeTicketCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            DecodeTicketCompleted(this, new DecodeTicketCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GenerateTicket", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GenerateTicket(string UserId) => (string)Invoke("GenerateTicket", new object[] { UserId })[0];

        public void GenerateTicketAsync(string UserId) => GenerateTicketAsync(UserId, null);

        public void GenerateTicketAsync(string UserId, object userState)
        {
            if (GenerateTicketOperationCompleted == null) GenerateTicketOperationCompleted = OnGenerateTicketOperationCompleted;
            InvokeAsync("GenerateTicket", new object[] { UserId }, GenerateTicketOperationCompleted, userState);
        }

        private void OnGenerateTicketOperationCompleted(object arg)
        {
            if (GenerateTicketCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GenerateTicketCompleted(this, new GenerateTicketCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "UploadRollXl", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void UploadRollXl(string UserId, string FileContents) => Invoke("UploadRollXl", new object[] { UserId, FileContents });

        public void UploadRollXlAsync(string UserId, string FileContents) => UploadRollXlAsync(UserId, FileContents, null);

        public void UploadRollXlAsync(string UserId, string FileContents, object userState)
        {
            if (UploadRollXlOperationCompleted == null) UploadRollXlOperationCompleted = OnUploadRollXlOperationCompleted;
            InvokeAsync("UploadRollXl", new object[] { UserId, FileContents }, UploadRollXlOperationCompleted, userState);
        }

        private void OnUploadRollXlOperationCompleted(object arg)
        {
            if (UploadRollXlCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            UploadRollXlCompleted(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoList", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public Videos GetVideoList(string CategoryDescription, string CustomerId) => (Videos)Invoke("GetVideoList", new object[] { CategoryDescription, CustomerId })[0];

        public void GetVideoListAsync(string CategoryDescription, string CustomerId) => GetVideoListAsync(CategoryDescription, CustomerId, null);

        public void GetVideoListAsync(string CategoryDescription, string CustomerId, object userState)
        {
            if (GetVideoListOperationCompleted == null) GetVideoListOperationCompleted = OnGetVideoListOperationCompleted;
            InvokeAsync("GetVideoList", new object[] { CategoryDescription, CustomerId }, GetVideoListOperationCompleted, userState);
        }

        private void OnGetVideoListOperationCompleted(object arg)
        {
            if (GetVideoListCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoListCompleted(this, new GetVideoListCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetPagedVideoList", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public Videos GetPagedVideoList(string CustomerId, int FirstResult, int PagedQty) => (Videos)Invoke("GetPagedVideoList", new object[] { CustomerId, FirstResult, PagedQty })[0];

        public void GetPagedVideoListAsync(string CustomerId, int FirstResult, int PagedQty) => GetPagedVideoListAsync(CustomerId, FirstResult, PagedQty, null);

        public void GetPagedVideoListAsync(string CustomerId, int FirstResult, int PagedQty, object userState)
        {
            if (GetPagedVideoListOperationCompleted == null) GetPagedVideoListOperationCompleted = OnGetPagedVideoListOperationCompleted;
            InvokeAsync("GetPagedVideoList", new object[] { CustomerId, FirstResult, PagedQty }, GetPagedVideoListOperationCompleted, userState);
        }

        private void OnGetPagedVideoListOperationCompleted(object arg)
        {
            if (GetPagedVideoListCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetPagedVideoListCompleted(this, new GetPagedVideoListCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLink", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLink(string VideoId, string CurrentUserId) => (string)Invoke("GetVideoLink", new object[] { VideoId, CurrentUserId })[0];

        public void GetVideoLinkAsync(string VideoId, string CurrentUserId) => GetVideoLinkAsync(VideoId, CurrentUserId, null);

        public void GetVideoLinkAsync(string VideoId, string CurrentUserId, object userState)
        {
            if (GetVideoLinkOperationCompleted == null) GetVideoLinkOperationCompleted = OnGetVideoLinkOperationCompleted;
            InvokeAsync("GetVideoLink", new object[] { VideoId, CurrentUserId }, GetVideoLinkOperationCompleted, userState);
        }

        private void OnGetVideoLinkOperationCompleted(object arg)
        {
            if (GetVideoLinkCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkCompleted(this, new GetVideoLinkCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetEmbeddedVideoLink", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetEmbeddedVideoLink(string VideoId, string CurrentUserId) => (string)Invoke("GetEmbeddedVideoLink", new object[] { VideoId, CurrentUserId })[0];

        public void GetEmbeddedVideoLinkAsync(string VideoId, string CurrentUserId) => GetEmbeddedVideoLinkAsync(VideoId, CurrentUserId, null);

        public void GetEmbeddedVideoLinkAsync(string VideoId, string CurrentUserId, object userState)
        {
            if (GetEmbeddedVideoLinkOperationCompleted == null) GetEmbeddedVideoLinkOperationCompleted = OnGetEmbeddedVideoLinkOperationCompleted;
            InvokeAsync("GetEmbeddedVideoLink", new object[] { VideoId, CurrentUserId }, GetEmbeddedVideoLinkOperationCompleted, userState);
        }

        private void OnGetEmbeddedVideoLinkOperationCompleted(object arg)
        {
            if (GetEmbeddedVideoLinkCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetEmbeddedVideoLinkCompleted(this, new GetEmbeddedVideoLinkCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkIdForPrimary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkIdForPrimary(string Username, string VideoId) => (string)Invoke("GetVideoLinkIdForPrimary", new object[] { Username, VideoId })[0];

        public void GetVideoLinkIdForPrimaryAsync(string Username, string VideoId) => GetVideoLinkIdForPrimaryAsync(Username, VideoId, null);

        public void GetVideoLinkIdForPrimaryAsync(string Username, string VideoId, object userState)
        {
            if (GetVideoLinkIdForPrimaryOperationCompleted == null) GetVideoLinkIdForPrimaryOperationCompleted = OnGetVideoLinkIdForPrimaryOperationCompleted;
            InvokeAsync("GetVideoLinkIdForPrimary", new object[] { Username, VideoId }, GetVideoLinkIdForPrimaryOperationCompleted, userState);
        }

        private void OnGetVideoLinkIdForPrimaryOperationCompleted(object arg)
        {
            if (GetVideoLinkIdForPrimaryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkIdForPrimaryCompleted(this, new GetVideoLinkIdForPrimaryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "UploadUsersForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool UploadUsersForLibrary(string HomeUsername, string HomePassword, User[] Users) => (bool)Invoke("UploadUsersForLibrary", new object[] { HomeUsername, HomePassword, Users })[0];

        public void UploadUsersForLibraryAsync(string HomeUsername, string HomePassword, User[] Users) => UploadUsersForLibraryAsync(HomeUsername, HomePassword, Users, null);

        public void UploadUsersForLibraryAsync(string HomeUsername, string HomePassword, User[] Users, object userState)
        {
            if (UploadUsersForLibraryOperationCompleted == null) UploadUsersForLibraryOperationCompleted = OnUploadUsersForLibraryOperationCompleted;
            InvokeAsync("UploadUsersForLibrary", new object[] { HomeUsername, HomePassword, Users }, UploadUsersForLibraryOperationCompleted, userState);
        }

        private void OnUploadUsersForLibraryOperationCompleted(object arg)
        {
            if (UploadUsersForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            UploadUsersForLibraryCompleted(this, new UploadUsersForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetUsersForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public User[] GetUsersForLibrary(string HomeUsername, string HomePassword) => (User[])Invoke("GetUsersForLibrary", new object[] { HomeUsername, HomePassword })[0];

        public void GetUsersForLibraryAsync(string HomeUsername, string HomePassword) => GetUsersForLibraryAsync(HomeUsername, HomePassword, null);

        public void GetUsersForLibraryAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (GetUsersForLibraryOperationCompleted == null) GetUsersForLibraryOperationCompleted = OnGetUsersForLibraryOperationCompleted;
            InvokeAsync("GetUsersForLibrary", new object[] { HomeUsername, HomePassword }, GetUsersForLibraryOperationCompleted, userState);
        }

        private void OnGetUsersForLibraryOperationCompleted(object arg)
        {
            if (GetUsersForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetUsersForLibraryCompleted(this, new GetUsersForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SecuritySettingsForLibraryCache", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SecuritySettingsForLibraryCache(string HomeUsername, string HomePassword, bool IsCacheEnabled, string ServerLocation) => (bool)Invoke("SecuritySettingsForLibraryCache", new object[] { HomeUsername, HomePassword, IsCacheEnabled, ServerLocation })[0];

        public void SecuritySettingsForLibraryCacheAsync(string HomeUsername, string HomePassword, bool IsCacheEnabled, string ServerLocation) => SecuritySettingsForLibraryCacheAsync(HomeUsername, HomePassword, IsCacheEnabled, ServerLocation, null);

        public void SecuritySettingsForLibraryCacheAsync(string HomeUsername, string HomePassword, bool IsCacheEnabled, string ServerLocation, object userState)
        {
            if (SecuritySettingsForLibraryCacheOperationCompleted == null) SecuritySettingsForLibraryCacheOperationCompleted = OnSecuritySettingsForLibraryCacheOperationCompleted;
            InvokeAsync("SecuritySettingsForLibraryCache", new object[] { HomeUsername, HomePassword, IsCacheEnabled, ServerLocation }, SecuritySettingsForLibraryCacheOperationCompleted, userState);
        }

        private void OnSecuritySettingsForLibraryCacheOperationCompleted(object arg)
        {
            if (SecuritySettingsForLibraryCacheCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SecuritySettingsForLibraryCacheCompleted(this, new SecuritySettingsForLibraryCacheCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SecuritySettingsForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SecuritySettingsForLibrary(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites) => (bool)Invoke("SecuritySettingsForLibrary", new object[] { HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites })[0];

        public void SecuritySettingsForLibraryAsync(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites) => SecuritySettingsForLibraryAsync(HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites, null);

        public void SecuritySettingsForLibraryAsync(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites, object userState)
        {
            if (SecuritySettingsForLibraryOperationCompleted == null) SecuritySettingsForLibraryOperationCompleted = OnSecuritySettingsForLibraryOperationCompleted;
            InvokeAsync("SecuritySettingsForLibrary", new object[] { HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites }, SecuritySettingsForLibraryOperationCompleted, userState);
        }

        private void OnSecuritySettingsForLibraryOperationCompleted(object arg)
        {
            if (SecuritySettingsForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SecuritySettingsForLibraryCompleted(this, new SecuritySettingsForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "UpdateCustomerCreditsHoursForCentral", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool UpdateCustomerCreditsHoursForCentral(string SecurityKey, int CustomerCrmId, string StartDate, string EndDate, int CreditedHours) => (bool)Invoke("UpdateCustomerCreditsHoursForCentral", new object[] { SecurityKey, CustomerCrmId, StartDate, EndDate, CreditedHours })[0];

        public void UpdateCustomerCreditsHoursForCentralAsync(string SecurityKey, int CustomerCrmId, string StartDate, string EndDate, int CreditedHours) => UpdateCustomerCreditsHoursForCentralAsync(SecurityKey, CustomerCrmId, StartDate, EndDate, CreditedHours, null);

        public void UpdateCustomerCreditsHoursForCentralAsync(string SecurityKey, int CustomerCrmId, string StartDate, string EndDate, int CreditedHours, object userState)
        {
            if (UpdateCustomerCreditsHoursForCentralOperationCompleted == null) UpdateCustomerCreditsHoursForCentralOperationCompleted = OnUpdateCustomerCreditsHoursForCentralOperationCompleted;
            InvokeAsync("UpdateCustomerCreditsHoursForCentral", new object[] { SecurityKey, CustomerCrmId, StartDate, EndDate, CreditedHours }, UpdateCustomerCreditsHoursForCentralOperationCompleted, userState);
        }

        private void OnUpdateCustomerCreditsHoursForCentralOperationCompleted(object arg)
        {
            if (UpdateCustomerCreditsHoursForCentralCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            UpdateCustomerCreditsHoursForCentralCompleted(this, new UpdateCustomerCreditsHoursForCentralCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "UpdateCustomerStorageHoursForCentral", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool UpdateCustomerStorageHoursForCentral(string SecurityKey, int CustomerCrmId, int CreditedStorage) => (bool)Invoke("UpdateCustomerStorageHoursForCentral", new object[] { SecurityKey, CustomerCrmId, CreditedStorage })[0];

        public void UpdateCustomerStorageHoursForCentralAsync(string SecurityKey, int CustomerCrmId, int CreditedStorage) => UpdateCustomerStorageHoursForCentralAsync(SecurityKey, CustomerCrmId, CreditedStorage, null);

        public void UpdateCustomerStorageHoursForCentralAsync(string SecurityKey, int CustomerCrmId, int CreditedStorage, object userState)
        {
            if (UpdateCustomerStorageHoursForCentralOperationCompleted == null) UpdateCustomerStorageHoursForCentralOperationCompleted = OnUpdateCustomerStorageHoursForCentralOperationCompleted;
            InvokeAsync("UpdateCustomerStorageHoursForCentral", new object[] { SecurityKey, CustomerCrmId, CreditedStorage }, UpdateCustomerStorageHoursForCentralOperationCompleted, userState);
        }

        private void OnUpdateCustomerStorageHoursForCentralOperationCompleted(object arg)
        {
            if (UpdateCustomerStorageHoursForCentralCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            UpdateCustomerStorageHoursForCentralCompleted(this, new UpdateCustomerStorageHoursForCentralCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetCustomerLicenceForCentral", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public Licence GetCustomerLicenceForCentral(string SecurityKey, int CustomerCrmId) => (Licence)Invoke("GetCustomerLicenceForCentral", new object[] { SecurityKey, CustomerCrmId })[0];

        public void GetCustomerLicenceForCentralAsync(string SecurityKey, int CustomerCrmId) => GetCustomerLicenceForCentralAsync(SecurityKey, CustomerCrmId, null);

        public void GetCustomerLicenceForCentralAsync(string SecurityKey, int CustomerCrmId, object userState)
        {
            if (GetCustomerLicenceForCentralOperationCompleted == null) GetCustomerLicenceForCentralOperationCompleted = OnGetCustomerLicenceForCentralOperationCompleted;
            InvokeAsync("GetCustomerLicenceForCentral", new object[] { SecurityKey, CustomerCrmId }, GetCustomerLicenceForCentralOperationCompleted, userState);
        }

        private void OnGetCustomerLicenceForCentralOperationCompleted(object arg)
        {
            if (GetCustomerLicenceForCentralCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetCustomerLicenceForCentralCompleted(this, new GetCustomerLicenceForCentralCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDb", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDb(string HomeUsername, string HomePassword, Videos Videos) => (bool)Invoke("SyncLybraryServerDb", new object[] { HomeUsername, HomePassword, Videos })[0];

        public void SyncLybraryServerDbAsync(string HomeUsername, string HomePassword, Videos Videos) => SyncLybraryServerDbAsync(HomeUsername, HomePassword, Videos, null);

        public void SyncLybraryServerDbAsync(string HomeUsername, string HomePassword, Videos Videos, object userState)
        {
            if (SyncLybraryServerDbOperationCompleted == null) SyncLybraryServerDbOperationCompleted = OnSyncLybraryServerDbOperationCompleted;
            InvokeAsync("SyncLybraryServerDb", new object[] { HomeUsername, HomePassword, Videos }, SyncLybraryServerDbOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbCompleted(this, new SyncLybraryServerDbCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDb_TestUpload", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDb_TestUpload(string HomeUsername, string HomePassword, Videos Videos) => (bool)Invoke("SyncLybraryServerDb_TestUpload", new object[] { HomeUsername, HomePassword, Videos })[0];

        public void SyncLybraryServerDb_TestUploadAsync(string HomeUsername, string HomePassword, Videos Videos) => SyncLybraryServerDb_TestUploadAsync(HomeUsername, HomePassword, Videos, null);

        public void SyncLybraryServerDb_TestUploadAsync(string HomeUsername, string HomePassword, Videos Videos, object userState)
        {
            if (SyncLybraryServerDb_TestUploadOperationCompleted == null) SyncLybraryServerDb_TestUploadOperationCompleted = OnSyncLybraryServerDb_TestUploadOperationCompleted;
            InvokeAsync("SyncLybraryServerDb_TestUpload", new object[] { HomeUsername, HomePassword, Videos }, SyncLybraryServerDb_TestUploadOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDb_TestUploadOperationCompleted(object arg)
        {
            if (SyncLybraryServerDb_TestUploadCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDb_TestUploadCompleted(this, new SyncLybraryServerDb_TestUploadCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetLinksForMasterContent", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public VideoLinkSummaryList GetLinksForMasterContent(int SchoolCrmId, string Category) => (VideoLinkSummaryList)Invoke("GetLinksForMasterContent", new object[] { SchoolCrmId, Category })[0];

        public void GetLinksForMasterContentAsync(int SchoolCrmId, string Category) => GetLinksForMasterContentAsync(SchoolCrmId, Category, null);

        public void GetLinksForMasterContentAsync(int SchoolCrmId, string Category, object userState)
        {
            if (GetLinksForMasterContentOperationCompleted == null) GetLinksForMasterContentOperationCompleted = OnGetLinksForMasterContentOperationCompleted;
            InvokeAsync("GetLinksForMasterContent", new object[] { SchoolCrmId, Category }, GetLinksForMasterContentOperationCompleted, userState);
        }

        private void OnGetLinksForMasterContentOperationCompleted(object arg)
        {
            if (GetLinksForMasterContentCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetLinksForMasterContentCompleted(this, new GetLinksForMasterContentCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_ForceOnlineFullReImport", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool FullReSync_ForceOnlineFullReImport(string HomeUsername, string HomePassword) => (bool)Invoke("FullReSync_ForceOnlineFullReImport", new object[] { HomeUsername, HomePassword })[0];

        public void FullReSync_ForceOnlineFullReImportAsync(string HomeUsername, string HomePassword) => FullReSync_ForceOnlineFullReImportAsync(HomeUsername, HomePassword, null);

        public void FullReSync_ForceOnlineFullReImportAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (FullReSync_ForceOnlineFullReImportOperationCompleted == null) FullReSync_ForceOnlineFullReImportOperationCompleted = OnFullReSync_ForceOnlineFullReImportOperationCompleted;
            InvokeAsync("FullReSync_ForceOnlineFullReImport", new object[] { HomeUsername, HomePassword }, FullReSync_ForceOnlineFullReImportOperationCompleted, userState);
        }

        private void OnFullReSync_ForceOnlineFullReImportOperationCompleted(object arg)
        {
            if (FullReSync_ForceOnlineFullReImportCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_ForceOnlineFullReImportCompleted(this, new FullReSync_ForceOnlineFullReImportCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_ForceOnlineFullReImportv2", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool FullReSync_ForceOnlineFullReImportv2(string HomeUsername, string HomePassword, string Password) => (bool)Invoke("FullReSync_ForceOnlineFullReImportv2", new object[] { HomeUsername, HomePassword, Password })[0];

        public void FullReSync_ForceOnlineFullReImportv2Async(string HomeUsername, string HomePassword, string Password) => FullReSync_ForceOnlineFullReImportv2Async(HomeUsername, HomePassword, Password, null);

        public void FullReSync_ForceOnlineFullReImportv2Async(string HomeUsername, string HomePassword, string Password, object userState)
        {
            if (FullReSync_ForceOnlineFullReImportv2OperationCompleted == null) FullReSync_ForceOnlineFullReImportv2OperationCompleted = OnFullReSync_ForceOnlineFullReImportv2OperationCompleted;
            InvokeAsync("FullReSync_ForceOnlineFullReImportv2", new object[] { HomeUsername, HomePassword, Password }, FullReSync_ForceOnlineFullReImportv2OperationCompleted, userState);
        }

        private void OnFullReSync_ForceOnlineFullReImportv2OperationCompleted(object arg)
        {
            if (FullReSync_ForceOnlineFullReImportv2Completed == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_ForceOnlineFullReImportv2Completed(this, new FullReSync_ForceOnlineFullReImportv2CompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbUpdateCategories_test", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbUpdateCategories_test(string HomeUsername, string HomePassword, string Categories) => (bool)Invoke("SyncLybraryServerDbUpdateCategories_test", new object[] { HomeUsername, HomePassword, Categories })[0];

        public void SyncLybraryServerDbUpdateCategories_testAsync(string HomeUsername, string HomePassword, string Categories) => SyncLybraryServerDbUpdateCategories_testAsync(HomeUsername, HomePassword, Categories, null);

        public void SyncLybraryServerDbUpdateCategories_testAsync(string HomeUsername, string HomePassword, string Categories, object userState)
        {
            if (SyncLybraryServerDbUpdateCategories_testOperationCompleted == null) SyncLybraryServerDbUpdateCategories_testOperationCompleted = OnSyncLybraryServerDbUpdateCategories_testOperationCompleted;
            InvokeAsync("SyncLybraryServerDbUpdateCategories_test", new object[] { HomeUsername, HomePassword, Categories }, SyncLybraryServerDbUpdateCategories_testOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbUpdateCategories_testOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbUpdateCategories_testCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbUpdateCategories_testCompleted(this, new SyncLybraryServerDbUpdateCategories_testCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "ManualOnlineUpdate", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string ManualOnlineUpdate(string UpdateCustomerId) => (string)Invoke("ManualOnlineUpdate", new object[] { UpdateCustomerId })[0];

        public void ManualOnlineUpdateAsync(string UpdateCustomerId) => ManualOnlineUpdateAsync(UpdateCustomerId, null);

        public void ManualOnlineUpdateAsync(string UpdateCustomerId, object userState)
        {
            if (ManualOnlineUpdateOperationCompleted == null) ManualOnlineUpdateOperationCompleted = OnManualOnlineUpdateOperationCompleted;
            InvokeAsync("ManualOnlineUpdate", new object[] { UpdateCustomerId }, ManualOnlineUpdateOperationCompleted, userState);
        }

        private void OnManualOnlineUpdateOperationCompleted(object arg)
        {
            if (ManualOnlineUpdateCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            ManualOnlineUpdateCompleted(this, new ManualOnlineUpdateCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkIdForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkIdForLibrary(string VideoChecksum, string Username) => (string)Invoke("GetVideoLinkIdForLibrary", new object[] { VideoChecksum, Username })[0];

        public void GetVideoLinkIdForLibraryAsync(string VideoChecksum, string Username) => GetVideoLinkIdForLibraryAsync(VideoChecksum, Username, null);

        public void GetVideoLinkIdForLibraryAsync(string VideoChecksum, string Username, object userState)
        {
            if (GetVideoLinkIdForLibraryOperationCompleted == null) GetVideoLinkIdForLibraryOperationCompleted = OnGetVideoLinkIdForLibraryOperationCompleted;
            InvokeAsync("GetVideoLinkIdForLibrary", new object[] { VideoChecksum, Username }, GetVideoLinkIdForLibraryOperationCompleted, userState);
        }

        private void OnGetVideoLinkIdForLibraryOperationCompleted(object arg)
        {
            if (GetVideoLinkIdForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkIdForLibraryCompleted(this, new GetVideoLinkIdForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbDeleteVideosById_Test", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbDeleteVideosById_Test(string HomeUsername, string HomePassword, string VideoChecksums) => (bool)Invoke("SyncLybraryServerDbDeleteVideosById_Test", new object[] { HomeUsername, HomePassword, VideoChecksums })[0];

        public void SyncLybraryServerDbDeleteVideosById_TestAsync(string HomeUsername, string HomePassword, string VideoChecksums) => SyncLybraryServerDbDeleteVideosById_TestAsync(HomeUsername, HomePassword, VideoChecksums, null);

        public void SyncLybraryServerDbDeleteVideosById_TestAsync(string HomeUsername, string HomePassword, string VideoChecksums, object userState)
        {
            if (SyncLybraryServerDbDeleteVideosById_TestOperationCompleted == null) SyncLybraryServerDbDeleteVideosById_TestOperationCompleted = OnSyncLybraryServerDbDeleteVideosById_TestOperationCompleted;
            InvokeAsync("SyncLybraryServerDbDeleteVideosById_Test", new object[] { HomeUsername, HomePassword, VideoChecksums }, SyncLybraryServerDbDeleteVideosById_TestOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbDeleteVideosById_TestOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbDeleteVideosById_TestCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbDeleteVideosById_TestCompleted(this, new SyncLybraryServerDbDeleteVideosById_TestCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbMovedVideos_test", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbMovedVideos_test(string HomeUsername, string HomePassword, string CategoryLocalId, string CatDescription, string UdpateVideos) => (bool)Invoke("SyncLybraryServerDbMovedVideos_test", new object[] { HomeUsername, HomePassword, CategoryLocalId, CatDescription, UdpateVideos })[0];

        public void SyncLybraryServerDbMovedVideos_testAsync(string HomeUsername, string HomePassword, string CategoryLocalId, string CatDescription, string UdpateVideos) => SyncLybraryServerDbMovedVideos_testAsync(HomeUsername, HomePassword, CategoryLocalId, CatDescription, UdpateVideos, null);

        public void SyncLybraryServerDbMovedVideos_testAsync(string HomeUsername, string HomePassword, string CategoryLocalId, string CatDescription, string UdpateVideos, object userState)
        {
            if (SyncLybraryServerDbMovedVideos_testOperationCompleted == null) SyncLybraryServerDbMovedVideos_testOperationCompleted = OnSyncLybraryServerDbMovedVideos_testOperationCompleted;
            InvokeAsync("SyncLybraryServerDbMovedVideos_test", new object[] { HomeUsername, HomePassword, CategoryLocalId, CatDescription, UdpateVideos }, SyncLybraryServerDbMovedVideos_testOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbMovedVideos_testOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbMovedVideos_testCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbMovedVideos_testCompleted(this, new SyncLybraryServerDbMovedVideos_testCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerGetUploadedVideos", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public Videos SyncLybraryServerGetUploadedVideos(string HomeUsername, string HomePassword) => (Videos)Invoke("SyncLybraryServerGetUploadedVideos", new object[] { HomeUsername, HomePassword })[0];

        public void SyncLybraryServerGetUploadedVideosAsync(string HomeUsername, string HomePassword) => SyncLybraryServerGetUploadedVideosAsync(HomeUsername, HomePassword, null);

        public void SyncLybraryServerGetUploadedVideosAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (SyncLybraryServerGetUploadedVideosOperationCompleted == null) SyncLybraryServerGetUploadedVideosOperationCompleted = OnSyncLybraryServerGetUploadedVideosOperationCompleted;
            InvokeAsync("SyncLybraryServerGetUploadedVideos", new object[] { HomeUsername, HomePassword }, SyncLybraryServerGetUploadedVideosOperationCompleted, userState);
        }

        private void OnSyncLybraryServerGetUploadedVideosOperationCompleted(object arg)
        {
            if (SyncLybraryServerGetUploadedVideosCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerGetUploadedVideosCompleted(this, new SyncLybraryServerGetUploadedVideosCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadRequest", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public VideoChapter SyncLybraryServerUploadRequest(string HomeUsername, string HomePassword) => (VideoChapter)Invoke("SyncLybraryServerUploadRequest", new object[] { HomeUsername, HomePassword })[0];

        public void SyncLybraryServerUploadRequestAsync(string HomeUsername, string HomePassword) => SyncLybraryServerUploadRequestAsync(HomeUsername, HomePassword, null);

        public void SyncLybraryServerUploadRequestAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (SyncLybraryServerUploadRequestOperationCompleted == null) SyncLybraryServerUploadRequestOperationCompleted = OnSyncLybraryServerUploadRequestOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadRequest", new object[] { HomeUsername, HomePassword }, SyncLybraryServerUploadRequestOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadRequestOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadRequestCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadRequestCompleted(this, new SyncLybraryServerUploadRequestCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerVideoUploadLocation", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutInfo SyncLybraryServerVideoUploadLocation(string HomeUsername, string HomePassword, string ChapterChecksum) => (PutInfo)Invoke("SyncLybraryServerVideoUploadLocation", new object[] { HomeUsername, HomePassword, ChapterChecksum })[0];

        public void SyncLybraryServerVideoUploadLocationAsync(string HomeUsername, string HomePassword, string ChapterChecksum) => SyncLybraryServerVideoUploadLocationAsync(HomeUsername, HomePassword, ChapterChecksum, null);

        public void SyncLybraryServerVideoUploadLocationAsync(string HomeUsername, string HomePassword, string ChapterChecksum, object userState)
        {
            if (SyncLybraryServerVideoUploadLocationOperationCompleted == null) SyncLybraryServerVideoUploadLocationOperationCompleted = OnSyncLybraryServerVideoUploadLocationOperationCompleted;
            InvokeAsync("SyncLybraryServerVideoUploadLocation", new object[] { HomeUsername, HomePassword, ChapterChecksum }, SyncLybraryServerVideoUploadLocationOperationCompleted, userState);
        }

        private void OnSyncLybraryServerVideoUploadLocationOperationCompleted(object arg)
        {
            if (SyncLybraryServerVideoUploadLocationCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerVideoUploadLocationCompleted(this, new SyncLybraryServerVideoUploadLocationCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadRequestWithChapter", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public VideoChapter SyncLybraryServerUploadRequestWithChapter(string HomeUsername, string HomePassword, string ChapterChecksum) => (VideoChapter)Invoke("SyncLybraryServerUploadRequestWithChapter", new object[] { HomeUsername, HomePassword, ChapterChecksum })[0];

        public void SyncLybraryServerUploadRequestWithChapterAsync(string HomeUsername, string HomePassword, string ChapterChecksum) => SyncLybraryServerUploadRequestWithChapterAsync(HomeUsername, HomePassword, ChapterChecksum, null);

        public void SyncLybraryServerUploadRequestWithChapterAsync(string HomeUsername, string HomePassword, string ChapterChecksum, object userState)
        {
            if (SyncLybraryServerUploadRequestWithChapterOperationCompleted == null) SyncLybraryServerUploadRequestWithChapterOperationCompleted = OnSyncLybraryServerUploadRequestWithChapterOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadRequestWithChapter", new object[] { HomeUsername, HomePassword, ChapterChecksum }, SyncLybraryServerUploadRequestWithChapterOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadRequestWithChapterOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadRequestWithChapterCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadRequestWithChapterCompleted(this, new SyncLybraryServerUploadRequestWithChapterCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerVideoUploadLocationAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutInfo SyncLybraryServerVideoUploadLocationAzure(string HomeUsername, string HomePassword, string ChapterChecksum, string target) => (PutInfo)Invoke("SyncLybraryServerVideoUploadLocationAzure", new object[] { HomeUsername, HomePassword, ChapterChecksum, target })[0];

        public void SyncLybraryServerVideoUploadLocationAzureAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string target) => SyncLybraryServerVideoUploadLocationAzureAsync(HomeUsername, HomePassword, ChapterChecksum, target, null);

        public void SyncLybraryServerVideoUploadLocationAzureAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string target, object userState)
        {
            if (SyncLybraryServerVideoUploadLocationAzureOperationCompleted == null) SyncLybraryServerVideoUploadLocationAzureOperationCompleted = OnSyncLybraryServerVideoUploadLocationAzureOperationCompleted;
            InvokeAsync("SyncLybraryServerVideoUploadLocationAzure", new object[] { HomeUsername, HomePassword, ChapterChecksum, target }, SyncLybraryServerVideoUploadLocationAzureOperationCompleted, userState);
        }

        private void OnSyncLybraryServerVideoUploadLocationAzureOperationCompleted(object arg)
        {
            if (SyncLybraryServerVideoUploadLocationAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerVideoUploadLocationAzureCompleted(this, new SyncLybraryServerVideoUploadLocationAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerVideoUploadConfirmAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerVideoUploadConfirmAzure(string HomeUsername, string HomePassword, string ChapterChecksum, string target) => (bool)Invoke("SyncLybraryServerVideoUploadConfirmAzure", new object[] { HomeUsername, HomePassword, ChapterChecksum, target })[0];

        public void SyncLybraryServerVideoUploadConfirmAzureAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string target) => SyncLybraryServerVideoUploadConfirmAzureAsync(HomeUsername, HomePassword, ChapterChecksum, target, null);

        public void SyncLybraryServerVideoUploadConfirmAzureAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string target, object userState)
        {
            if (SyncLybraryServerVideoUploadConfirmAzureOperationCompleted == null) SyncLybraryServerVideoUploadConfirmAzureOperationCompleted = OnSyncLybraryServerVideoUploadConfirmAzureOperationCompleted;
            InvokeAsync("SyncLybraryServerVideoUploadConfirmAzure", new object[] { HomeUsername, HomePassword, ChapterChecksum, target }, SyncLybraryServerVideoUploadConfirmAzureOperationCompleted, userState);
        }

        private void OnSyncLybraryServerVideoUploadConfirmAzureOperationCompleted(object arg)
        {
            if (SyncLybraryServerVideoUploadConfirmAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerVideoUploadConfirmAzureCompleted(this, new SyncLybraryServerVideoUploadConfirmAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkIdForLibraryAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkIdForLibraryAzure(string VideoChecksum, string Username) => (string)Invoke("GetVideoLinkIdForLibraryAzure", new object[] { VideoChecksum, Username })[0];

        public void GetVideoLinkIdForLibraryAzureAsync(string VideoChecksum, string Username) => GetVideoLinkIdForLibraryAzureAsync(VideoChecksum, Username, null);

        public void GetVideoLinkIdForLibraryAzureAsync(string VideoChecksum, string Username, object userState)
        {
            if (GetVideoLinkIdForLibraryAzureOperationCompleted == null) GetVideoLinkIdForLibraryAzureOperationCompleted = OnGetVideoLinkIdForLibraryAzureOperationCompleted;
            InvokeAsync("GetVideoLinkIdForLibraryAzure", new object[] { VideoChecksum, Username }, GetVideoLinkIdForLibraryAzureOperationCompleted, userState);
        }

        private void OnGetVideoLinkIdForLibraryAzureOperationCompleted(object arg)
        {
            if (GetVideoLinkIdForLibraryAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkIdForLibraryAzureCompleted(this, new GetVideoLinkIdForLibraryAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkIdExistingForLibraryAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkIdExistingForLibraryAzure(string VideoChecksum, string Username) => (string)Invoke("GetVideoLinkIdExistingForLibraryAzure", new object[] { VideoChecksum, Username })[0];

        public void GetVideoLinkIdExistingForLibraryAzureAsync(string VideoChecksum, string Username) => GetVideoLinkIdExistingForLibraryAzureAsync(VideoChecksum, Username, null);

        public void GetVideoLinkIdExistingForLibraryAzureAsync(string VideoChecksum, string Username, object userState)
        {
            if (GetVideoLinkIdExistingForLibraryAzureOperationCompleted == null) GetVideoLinkIdExistingForLibraryAzureOperationCompleted = OnGetVideoLinkIdExistingForLibraryAzureOperationCompleted;
            InvokeAsync("GetVideoLinkIdExistingForLibraryAzure", new object[] { VideoChecksum, Username }, GetVideoLinkIdExistingForLibraryAzureOperationCompleted, userState);
        }

        private void OnGetVideoLinkIdExistingForLibraryAzureOperationCompleted(object arg)
        {
            if (GetVideoLinkIdExistingForLibraryAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkIdExistingForLibraryAzureCompleted(this, new GetVideoLinkIdExistingForLibraryAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_GetSendCategoryStructureUpdate_Test", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool FullReSync_GetSendCategoryStructureUpdate_Test() => (bool)Invoke("FullReSync_GetSendCategoryStructureUpdate_Test", new object[0])[0];

        public void FullReSync_GetSendCategoryStructureUpdate_TestAsync() => FullReSync_GetSendCategoryStructureUpdate_TestAsync(null);

        public void FullReSync_GetSendCategoryStructureUpdate_TestAsync(object userState)
        {
            if (FullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted == null) FullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted = OnFullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted;
            InvokeAsync("FullReSync_GetSendCategoryStructureUpdate_Test", new object[0], FullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted, userState);
        }

        private void OnFullReSync_GetSendCategoryStructureUpdate_TestOperationCompleted(object arg)
        {
            if (FullReSync_GetSendCategoryStructureUpdate_TestCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_GetSendCategoryStructureUpdate_TestCompleted(this, new FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "CopyContentContent", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public VideoLinkSummaryList CopyContentContent(int SourceSchoolCrmId, int DestinationSchoolCrmId, string Password) => (VideoLinkSummaryList)Invoke("CopyContentContent", new object[] { SourceSchoolCrmId, DestinationSchoolCrmId, Password })[0];

        public void CopyContentContentAsync(int SourceSchoolCrmId, int DestinationSchoolCrmId, string Password) => CopyContentContentAsync(SourceSchoolCrmId, DestinationSchoolCrmId, Password, null);

        public void CopyContentContentAsync(int SourceSchoolCrmId, int DestinationSchoolCrmId, string Password, object userState)
        {
            if (CopyContentContentOperationCompleted == null) CopyContentContentOperationCompleted = OnCopyContentContentOperationCompleted;
            InvokeAsync("CopyContentContent", new object[] { SourceSchoolCrmId, DestinationSchoolCrmId, Password }, CopyContentContentOperationCompleted, userState);
        }

        private void OnCopyContentContentOperationCompleted(object arg)
        {
            if (CopyContentContentCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            CopyContentContentCompleted(this, new CopyContentContentCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerVideoUploadLocationToAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutInfo SyncLybraryServerVideoUploadLocationToAzure(string username, string password, string checksum, string target, long size) => (PutInfo)Invoke("SyncLybraryServerVideoUploadLocationToAzure", new object[] { username, password, checksum, target, size })[0];

        public void SyncLybraryServerVideoUploadLocationToAzureAsync(string username, string password, string checksum, string target, long size) => SyncLybraryServerVideoUploadLocationToAzureAsync(username, password, checksum, target, size, null);

        public void SyncLybraryServerVideoUploadLocationToAzureAsync(string username, string password, string checksum, string target, long size, object userState)
        {
            if (SyncLybraryServerVideoUploadLocationToAzureOperationCompleted == null) SyncLybraryServerVideoUploadLocationToAzureOperationCompleted = OnSyncLybraryServerVideoUploadLocationToAzureOperationCompleted;
            InvokeAsync("SyncLybraryServerVideoUploadLocationToAzure", new object[] { username, password, checksum, target, size }, SyncLybraryServerVideoUploadLocationToAzureOperationCompleted, userState);
        }

        private void OnSyncLybraryServerVideoUploadLocationToAzureOperationCompleted(object arg)
        {
            if (SyncLybraryServerVideoUploadLocationToAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerVideoUploadLocationToAzureCompleted(this, new SyncLybraryServerVideoUploadLocationToAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkForLibrary(string VideoChecksum, string Username) => (string)Invoke("GetVideoLinkForLibrary", new object[] { VideoChecksum, Username })[0];

        public void GetVideoLinkForLibraryAsync(string VideoChecksum, string Username) => GetVideoLinkForLibraryAsync(VideoChecksum, Username, null);

        public void GetVideoLinkForLibraryAsync(string VideoChecksum, string Username, object userState)
        {
            if (GetVideoLinkForLibraryOperationCompleted == null) GetVideoLinkForLibraryOperationCompleted = OnGetVideoLinkForLibraryOperationCompleted;
            InvokeAsync("GetVideoLinkForLibrary", new object[] { VideoChecksum, Username }, GetVideoLinkForLibraryOperationCompleted, userState);
        }

        private void OnGetVideoLinkForLibraryOperationCompleted(object arg)
        {
            if (GetVideoLinkForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkForLibraryCompleted(this, new GetVideoLinkForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetEmbeddedVideoLinkForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetEmbeddedVideoLinkForLibrary(string VideoChecksum, string Username) => (string)Invoke("GetEmbeddedVideoLinkForLibrary", new object[] { VideoChecksum, Username })[0];

        public void GetEmbeddedVideoLinkForLibraryAsync(string VideoChecksum, string Username) => GetEmbeddedVideoLinkForLibraryAsync(VideoChecksum, Username, null);

        public void GetEmbeddedVideoLinkForLibraryAsync(string VideoChecksum, string Username, object userState)
        {
            if (GetEmbeddedVideoLinkForLibraryOperationCompleted == null) GetEmbeddedVideoLinkForLibraryOperationCompleted = OnGetEmbeddedVideoLinkForLibraryOperationCompleted;
            InvokeAsync("GetEmbeddedVideoLinkForLibrary", new object[] { VideoChecksum, Username }, GetEmbeddedVideoLinkForLibraryOperationCompleted, userState);
        }

        private void OnGetEmbeddedVideoLinkForLibraryOperationCompleted(object arg)
        {
            if (GetEmbeddedVideoLinkForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetEmbeddedVideoLinkForLibraryCompleted(this, new GetEmbeddedVideoLinkForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "ValidateAccountForLibrary", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public Settings ValidateAccountForLibrary(string HomeUsername, string HomePassword) => (Settings)Invoke("ValidateAccountForLibrary", new object[] { HomeUsername, HomePassword })[0];

        public void ValidateAccountForLibraryAsync(string HomeUsername, string HomePassword) => ValidateAccountForLibraryAsync(HomeUsername, HomePassword, null);

        public void ValidateAccountForLibraryAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (ValidateAccountForLibraryOperationCompleted == null) ValidateAccountForLibraryOperationCompleted = OnValidateAccountForLibraryOperationCompleted;
            InvokeAsync("ValidateAccountForLibrary", new object[] { HomeUsername, HomePassword }, ValidateAccountForLibraryOperationCompleted, userState);
        }

        private void OnValidateAccountForLibraryOperationCompleted(object arg)
        {
            if (ValidateAccountForLibraryCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            ValidateAccountForLibraryCompleted(this, new ValidateAccountForLibraryCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetCustomerInfo", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public CustomerInfo GetCustomerInfo(string HomeUsername, string HomePassword) => (CustomerInfo)Invoke("GetCustomerInfo", new object[] { HomeUsername, HomePassword })[0];

        public void GetCustomerInfoAsync(string HomeUsername, string HomePassword) => GetCustomerInfoAsync(HomeUsername, HomePassword, null);

        public void GetCustomerInfoAsync(string HomeUsername, string HomePassword, object userState)
        {
            if (GetCustomerInfoOperationCompleted == null) GetCustomerInfoOperationCompleted = OnGetCustomerInfoOperationCompleted;
            InvokeAsync("GetCustomerInfo", new object[] { HomeUsername, HomePassword }, GetCustomerInfoOperationCompleted, userState);
        }

        private void OnGetCustomerInfoOperationCompleted(object arg)
        {
            if (GetCustomerInfoCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetCustomerInfoCompleted(this, new GetCustomerInfoCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SecuritySettingsForLibraryV2", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SecuritySettingsForLibraryV2(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites, bool IsCacheEnabled, string CacheServerLocation) => (bool)Invoke("SecuritySettingsForLibraryV2", new object[] { HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites, IsCacheEnabled, CacheServerLocation })[0];

        public void SecuritySettingsForLibraryV2Async(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites, bool IsCacheEnabled, string CacheServerLocation) => SecuritySettingsForLibraryV2Async(HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites, IsCacheEnabled, CacheServerLocation, null);

        public void SecuritySettingsForLibraryV2Async(string HomeUsername, string HomePassword, bool IsRestrictedEnabled, bool IsAnonymousEnabled, string[] RestrictedWebsites, bool IsCacheEnabled, string CacheServerLocation, object userState)
        {
            if (SecuritySettingsForLibraryV2OperationCompleted == null) SecuritySettingsForLibraryV2OperationCompleted = OnSecuritySettingsForLibraryV2OperationCompleted;
            InvokeAsync("SecuritySettingsForLibraryV2", new object[] { HomeUsername, HomePassword, IsRestrictedEnabled, IsAnonymousEnabled, RestrictedWebsites, IsCacheEnabled, CacheServerLocation }, SecuritySettingsForLibraryV2OperationCompleted, userState);
        }

        private void OnSecuritySettingsForLibraryV2OperationCompleted(object arg)
        {
            if (SecuritySettingsForLibraryV2Completed == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SecuritySettingsForLibraryV2Completed(this, new SecuritySettingsForLibraryV2CompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "UpdateCustomerForCentral", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool UpdateCustomerForCentral(string SecurityKey, int CustomerId, string Name, string Suburb, string State, string CountryCode) => (bool)Invoke("UpdateCustomerForCentral", new object[] { SecurityKey, CustomerId, Name, Suburb, State, CountryCode })[0];

        public void UpdateCustomerForCentralAsync(string SecurityKey, int CustomerId, string Name, string Suburb, string State, string CountryCode) => UpdateCustomerForCentralAsync(SecurityKey, CustomerId, Name, Suburb, State, CountryCode, null);

        public void UpdateCustomerForCentralAsync(string SecurityKey, int CustomerId, string Name, string Suburb, string State, string CountryCode, object userState)
        {
            if (UpdateCustomerForCentralOperationCompleted == null) UpdateCustomerForCentralOperationCompleted = OnUpdateCustomerForCentralOperationCompleted;
            InvokeAsync("UpdateCustomerForCentral", new object[] { SecurityKey, CustomerId, Name, Suburb, State, CountryCode }, UpdateCustomerForCentralOperationCompleted, userState);
        }

        private void OnUpdateCustomerForCentralOperationCompleted(object arg)
        {
            if (UpdateCustomerForCentralCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            UpdateCustomerForCentralCompleted(this, new UpdateCustomerForCentralCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbAddVideos", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbAddVideos(string HomeUsername, string HomePassword, Videos Videos) => (bool)Invoke("SyncLybraryServerDbAddVideos", new object[] { HomeUsername, HomePassword, Videos })[0];

        public void SyncLybraryServerDbAddVideosAsync(string HomeUsername, string HomePassword, Videos Videos) => SyncLybraryServerDbAddVideosAsync(HomeUsername, HomePassword, Videos, null);

        public void SyncLybraryServerDbAddVideosAsync(string HomeUsername, string HomePassword, Videos Videos, object userState)
        {
            if (SyncLybraryServerDbAddVideosOperationCompleted == null) SyncLybraryServerDbAddVideosOperationCompleted = OnSyncLybraryServerDbAddVideosOperationCompleted;
            InvokeAsync("SyncLybraryServerDbAddVideos", new object[] { HomeUsername, HomePassword, Videos }, SyncLybraryServerDbAddVideosOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbAddVideosOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbAddVideosCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbAddVideosCompleted(this, new SyncLybraryServerDbAddVideosCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbDeleteVideos", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbDeleteVideos(string HomeUsername, string HomePassword, Videos Videos) => (bool)Invoke("SyncLybraryServerDbDeleteVideos", new object[] { HomeUsername, HomePassword, Videos })[0];

        public void SyncLybraryServerDbDeleteVideosAsync(string HomeUsername, string HomePassword, Videos Videos) => SyncLybraryServerDbDeleteVideosAsync(HomeUsername, HomePassword, Videos, null);

        public void SyncLybraryServerDbDeleteVideosAsync(string HomeUsername, string HomePassword, Videos Videos, object userState)
        {
            if (SyncLybraryServerDbDeleteVideosOperationCompleted == null) SyncLybraryServerDbDeleteVideosOperationCompleted = OnSyncLybraryServerDbDeleteVideosOperationCompleted;
            InvokeAsync("SyncLybraryServerDbDeleteVideos", new object[] { HomeUsername, HomePassword, Videos }, SyncLybraryServerDbDeleteVideosOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbDeleteVideosOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbDeleteVideosCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbDeleteVideosCompleted(this, new SyncLybraryServerDbDeleteVideosCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbDeleteVideosById", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbDeleteVideosById(string HomeUsername, string HomePassword, Guid[] VideoChecksums) => (bool)Invoke("SyncLybraryServerDbDeleteVideosById", new object[] { HomeUsername, HomePassword, VideoChecksums })[0];

        public void SyncLybraryServerDbDeleteVideosByIdAsync(string HomeUsername, string HomePassword, Guid[] VideoChecksums) => SyncLybraryServerDbDeleteVideosByIdAsync(HomeUsername, HomePassword, VideoChecksums, null);

        public void SyncLybraryServerDbDeleteVideosByIdAsync(string HomeUsername, string HomePassword, Guid[] VideoChecksums, object userState)
        {
            if (SyncLybraryServerDbDeleteVideosByIdOperationCompleted == null) SyncLybraryServerDbDeleteVideosByIdOperationCompleted = OnSyncLybraryServerDbDeleteVideosByIdOperationCompleted;
            InvokeAsync("SyncLybraryServerDbDeleteVideosById", new object[] { HomeUsername, HomePassword, VideoChecksums }, SyncLybraryServerDbDeleteVideosByIdOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbDeleteVideosByIdOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbDeleteVideosByIdCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbDeleteVideosByIdCompleted(this, new SyncLybraryServerDbDeleteVideosByIdCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbUpdateCategories", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbUpdateCategories(string HomeUsername, string HomePassword, Category[] Categories) => (bool)Invoke("SyncLybraryServerDbUpdateCategories", new object[] { HomeUsername, HomePassword, Categories })[0];

        public void SyncLybraryServerDbUpdateCategoriesAsync(string HomeUsername, string HomePassword, Category[] Categories) => SyncLybraryServerDbUpdateCategoriesAsync(HomeUsername, HomePassword, Categories, null);

        public void SyncLybraryServerDbUpdateCategoriesAsync(string HomeUsername, string HomePassword, Category[] Categories, object userState)
        {
            if (SyncLybraryServerDbUpdateCategoriesOperationCompleted == null) SyncLybraryServerDbUpdateCategoriesOperationCompleted = OnSyncLybraryServerDbUpdateCategoriesOperationCompleted;
            InvokeAsync("SyncLybraryServerDbUpdateCategories", new object[] { HomeUsername, HomePassword, Categories }, SyncLybraryServerDbUpdateCategoriesOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbUpdateCategoriesOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbUpdateCategoriesCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbUpdateCategoriesCompleted(this, new SyncLybraryServerDbUpdateCategoriesCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerDbMovedVideos", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerDbMovedVideos(string HomeUsername, string HomePassword, Category Category, Guid[] UdpateVideos) => (bool)Invoke("SyncLybraryServerDbMovedVideos", new object[] { HomeUsername, HomePassword, Category, UdpateVideos })[0];

        public void SyncLybraryServerDbMovedVideosAsync(string HomeUsername, string HomePassword, Category Category, Guid[] UdpateVideos) => SyncLybraryServerDbMovedVideosAsync(HomeUsername, HomePassword, Category, UdpateVideos, null);

        public void SyncLybraryServerDbMovedVideosAsync(string HomeUsername, string HomePassword, Category Category, Guid[] UdpateVideos, object userState)
        {
            if (SyncLybraryServerDbMovedVideosOperationCompleted == null) SyncLybraryServerDbMovedVideosOperationCompleted = OnSyncLybraryServerDbMovedVideosOperationCompleted;
            InvokeAsync("SyncLybraryServerDbMovedVideos", new object[] { HomeUsername, HomePassword, Category, UdpateVideos }, SyncLybraryServerDbMovedVideosOperationCompleted, userState);
        }

        private void OnSyncLybraryServerDbMovedVideosOperationCompleted(object arg)
        {
            if (SyncLybraryServerDbMovedVideosCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerDbMovedVideosCompleted(this, new SyncLybraryServerDbMovedVideosCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadResourceCheck", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerUploadResourceCheck(string ResourceChecksum, string ResourceExtension) => (bool)Invoke("SyncLybraryServerUploadResourceCheck", new object[] { ResourceChecksum, ResourceExtension })[0];

        public void SyncLybraryServerUploadResourceCheckAsync(string ResourceChecksum, string ResourceExtension) => SyncLybraryServerUploadResourceCheckAsync(ResourceChecksum, ResourceExtension, null);

        public void SyncLybraryServerUploadResourceCheckAsync(string ResourceChecksum, string ResourceExtension, object userState)
        {
            if (SyncLybraryServerUploadResourceCheckOperationCompleted == null) SyncLybraryServerUploadResourceCheckOperationCompleted = OnSyncLybraryServerUploadResourceCheckOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadResourceCheck", new object[] { ResourceChecksum, ResourceExtension }, SyncLybraryServerUploadResourceCheckOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadResourceCheckOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadResourceCheckCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadResourceCheckCompleted(this, new SyncLybraryServerUploadResourceCheckCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadResource", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void SyncLybraryServerUploadResource(string HomeUsername, string HomePassword, string ResourceChecksum, string ResourceExtension, string FileContents) => Invoke("SyncLybraryServerUploadResource", new object[] { HomeUsername, HomePassword, ResourceChecksum, ResourceExtension, FileContents });

        public void SyncLybraryServerUploadResourceAsync(string HomeUsername, string HomePassword, string ResourceChecksum, string ResourceExtension, string FileContents) => SyncLybraryServerUploadResourceAsync(HomeUsername, HomePassword, ResourceChecksum, ResourceExtension, FileContents, null);

        public void SyncLybraryServerUploadResourceAsync(string HomeUsername, string HomePassword, string ResourceChecksum, string ResourceExtension, string FileContents, object userState)
        {
            if (SyncLybraryServerUploadResourceOperationCompleted == null) SyncLybraryServerUploadResourceOperationCompleted = OnSyncLybraryServerUploadResourceOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadResource", new object[] { HomeUsername, HomePassword, ResourceChecksum, ResourceExtension, FileContents }, SyncLybraryServerUploadResourceOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadResourceOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadResourceCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadResourceCompleted(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadChapterThumbnailCheck", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerUploadChapterThumbnailCheck(string ChapterChecksum) => (bool)Invoke("SyncLybraryServerUploadChapterThumbnailCheck", new object[] { ChapterChecksum })[0];

        public void SyncLybraryServerUploadChapterThumbnailCheckAsync(string ChapterChecksum) => SyncLybraryServerUploadChapterThumbnailCheckAsync(ChapterChecksum, null);

        public void SyncLybraryServerUploadChapterThumbnailCheckAsync(string ChapterChecksum, object userState)
        {
            if (SyncLybraryServerUploadChapterThumbnailCheckOperationCompleted == null) SyncLybraryServerUploadChapterThumbnailCheckOperationCompleted = OnSyncLybraryServerUploadChapterThumbnailCheckOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadChapterThumbnailCheck", new object[] { ChapterChecksum }, SyncLybraryServerUploadChapterThumbnailCheckOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadChapterThumbnailCheckOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadChapterThumbnailCheckCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadChapterThumbnailCheckCompleted(this, new SyncLybraryServerUploadChapterThumbnailCheckCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadChapterThumbnail", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void SyncLybraryServerUploadChapterThumbnail(string HomeUsername, string HomePassword, string ChapterChecksum, string FileContents) => Invoke("SyncLybraryServerUploadChapterThumbnail", new object[] { HomeUsername, HomePassword, ChapterChecksum, FileContents });

        public void SyncLybraryServerUploadChapterThumbnailAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string FileContents) => SyncLybraryServerUploadChapterThumbnailAsync(HomeUsername, HomePassword, ChapterChecksum, FileContents, null);

        public void SyncLybraryServerUploadChapterThumbnailAsync(string HomeUsername, string HomePassword, string ChapterChecksum, string FileContents, object userState)
        {
            if (SyncLybraryServerUploadChapterThumbnailOperationCompleted == null) SyncLybraryServerUploadChapterThumbnailOperationCompleted = OnSyncLybraryServerUploadChapterThumbnailOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadChapterThumbnail", new object[] { HomeUsername, HomePassword, ChapterChecksum, FileContents }, SyncLybraryServerUploadChapterThumbnailOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadChapterThumbnailOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadChapterThumbnailCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadChapterThumbnailCompleted(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadCoverImageCheck", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerUploadCoverImageCheck(string VideoChecksum) => (bool)Invoke("SyncLybraryServerUploadCoverImageCheck", new object[] { VideoChecksum })[0];

        public void SyncLybraryServerUploadCoverImageCheckAsync(string VideoChecksum) => SyncLybraryServerUploadCoverImageCheckAsync(VideoChecksum, null);

        public void SyncLybraryServerUploadCoverImageCheckAsync(string VideoChecksum, object userState)
        {
            if (SyncLybraryServerUploadCoverImageCheckOperationCompleted == null) SyncLybraryServerUploadCoverImageCheckOperationCompleted = OnSyncLybraryServerUploadCoverImageCheckOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadCoverImageCheck", new object[] { VideoChecksum }, SyncLybraryServerUploadCoverImageCheckOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadCoverImageCheckOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadCoverImageCheckCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadCoverImageCheckCompleted(this, new SyncLybraryServerUploadCoverImageCheckCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadCoverImage", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void SyncLybraryServerUploadCoverImage(string HomeUsername, string HomePassword, string VideoChecksum, string FileContents) => Invoke("SyncLybraryServerUploadCoverImage", new object[] { HomeUsername, HomePassword, VideoChecksum, FileContents });

        public void SyncLybraryServerUploadCoverImageAsync(string HomeUsername, string HomePassword, string VideoChecksum, string FileContents) => SyncLybraryServerUploadCoverImageAsync(HomeUsername, HomePassword, VideoChecksum, FileContents, null);

        public void SyncLybraryServerUploadCoverImageAsync(string HomeUsername, string HomePassword, string VideoChecksum, string FileContents, object userState)
        {
            if (SyncLybraryServerUploadCoverImageOperationCompleted == null) SyncLybraryServerUploadCoverImageOperationCompleted = OnSyncLybraryServerUploadCoverImageOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadCoverImage", new object[] { HomeUsername, HomePassword, VideoChecksum, FileContents }, SyncLybraryServerUploadCoverImageOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadCoverImageOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadCoverImageCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadCoverImageCompleted(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadCoverImageCheckV2", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerUploadCoverImageCheckV2(string homeUserName, string homePassword, string videoChecksum, string imageChecksum) => (bool)Invoke("SyncLybraryServerUploadCoverImageCheckV2", new object[] { homeUserName, homePassword, videoChecksum, imageChecksum })[0];

        public void SyncLybraryServerUploadCoverImageCheckV2Async(string homeUserName, string homePassword, string videoChecksum, string imageChecksum) => SyncLybraryServerUploadCoverImageCheckV2Async(homeUserName, homePassword, videoChecksum, imageChecksum, null);

        public void SyncLybraryServerUploadCoverImageCheckV2Async(string homeUserName, string homePassword, string videoChecksum, string imageChecksum, object userState)
        {
            if (SyncLybraryServerUploadCoverImageCheckV2OperationCompleted == null) SyncLybraryServerUploadCoverImageCheckV2OperationCompleted = OnSyncLybraryServerUploadCoverImageCheckV2OperationCompleted;
            InvokeAsync("SyncLybraryServerUploadCoverImageCheckV2", new object[] { homeUserName, homePassword, videoChecksum, imageChecksum }, SyncLybraryServerUploadCoverImageCheckV2OperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadCoverImageCheckV2OperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadCoverImageCheckV2Completed == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadCoverImageCheckV2Completed(this, new SyncLybraryServerUploadCoverImageCheckV2CompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadCoverImageV2", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void SyncLybraryServerUploadCoverImageV2(string homeUserName, string homePassword, string videoChecksum, string imageChecksum, string fileContents) => Invoke("SyncLybraryServerUploadCoverImageV2", new object[] { homeUserName, homePassword, videoChecksum, imageChecksum, fileContents });

        public void SyncLybraryServerUploadCoverImageV2Async(string homeUserName, string homePassword, string videoChecksum, string imageChecksum, string fileContents) => SyncLybraryServerUploadCoverImageV2Async(homeUserName, homePassword, videoChecksum, imageChecksum, fileContents, null);

        public void SyncLybraryServerUploadCoverImageV2Async(string homeUserName, string homePassword, string videoChecksum, string imageChecksum, string fileContents, object userState)
        {
            if (SyncLybraryServerUploadCoverImageV2OperationCompleted == null) SyncLybraryServerUploadCoverImageV2OperationCompleted = OnSyncLybraryServerUploadCoverImageV2OperationCompleted;
            InvokeAsync("SyncLybraryServerUploadCoverImageV2", new object[] { homeUserName, homePassword, videoChecksum, imageChecksum, fileContents }, SyncLybraryServerUploadCoverImageV2OperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadCoverImageV2OperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadCoverImageV2Completed == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadCoverImageV2Completed(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadSubtitleCheck", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool SyncLybraryServerUploadSubtitleCheck(string SubtitlesChecksum) => (bool)Invoke("SyncLybraryServerUploadSubtitleCheck", new object[] { SubtitlesChecksum })[0];

        public void SyncLybraryServerUploadSubtitleCheckAsync(string SubtitlesChecksum) => SyncLybraryServerUploadSubtitleCheckAsync(SubtitlesChecksum, null);

        public void SyncLybraryServerUploadSubtitleCheckAsync(string SubtitlesChecksum, object userState)
        {
            if (SyncLybraryServerUploadSubtitleCheckOperationCompleted == null) SyncLybraryServerUploadSubtitleCheckOperationCompleted = OnSyncLybraryServerUploadSubtitleCheckOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadSubtitleCheck", new object[] { SubtitlesChecksum }, SyncLybraryServerUploadSubtitleCheckOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadSubtitleCheckOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadSubtitleCheckCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadSubtitleCheckCompleted(this, new SyncLybraryServerUploadSubtitleCheckCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "SyncLybraryServerUploadSubtitle", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void SyncLybraryServerUploadSubtitle(string HomeUsername, string HomePassword, string SubtitlesChecksum, string FileContents) => Invoke("SyncLybraryServerUploadSubtitle", new object[] { HomeUsername, HomePassword, SubtitlesChecksum, FileContents });

        public void SyncLybraryServerUploadSubtitleAsync(string HomeUsername, string HomePassword, string SubtitlesChecksum, string FileContents) => SyncLybraryServerUploadSubtitleAsync(HomeUsername, HomePassword, SubtitlesChecksum, FileContents, null);

        public void SyncLybraryServerUploadSubtitleAsync(string HomeUsername, string HomePassword, string SubtitlesChecksum, string FileContents, object userState)
        {
            if (SyncLybraryServerUploadSubtitleOperationCompleted == null) SyncLybraryServerUploadSubtitleOperationCompleted = OnSyncLybraryServerUploadSubtitleOperationCompleted;
            InvokeAsync("SyncLybraryServerUploadSubtitle", new object[] { HomeUsername, HomePassword, SubtitlesChecksum, FileContents }, SyncLybraryServerUploadSubtitleOperationCompleted, userState);
        }

        private void OnSyncLybraryServerUploadSubtitleOperationCompleted(object arg)
        {
            if (SyncLybraryServerUploadSubtitleCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SyncLybraryServerUploadSubtitleCompleted(this, new AsyncCompletedEventArgs(a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_GetServerCurrentTime", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public DateTime FullReSync_GetServerCurrentTime() => (DateTime)Invoke("FullReSync_GetServerCurrentTime", new object[0])[0];

        public void FullReSync_GetServerCurrentTimeAsync() => FullReSync_GetServerCurrentTimeAsync(null);

        public void FullReSync_GetServerCurrentTimeAsync(object userState)
        {
            if (FullReSync_GetServerCurrentTimeOperationCompleted == null) FullReSync_GetServerCurrentTimeOperationCompleted = OnFullReSync_GetServerCurrentTimeOperationCompleted;
            InvokeAsync("FullReSync_GetServerCurrentTime", new object[0], FullReSync_GetServerCurrentTimeOperationCompleted, userState);
        }

        private void OnFullReSync_GetServerCurrentTimeOperationCompleted(object arg)
        {
            if (FullReSync_GetServerCurrentTimeCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_GetServerCurrentTimeCompleted(this, new FullReSync_GetServerCurrentTimeCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_GetSendCategoryStructureUpdate", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool FullReSync_GetSendCategoryStructureUpdate(string HomeUsername, string HomePassword, VideoProxyForFullUpdate[] CategoryUpdates) => (bool)Invoke("FullReSync_GetSendCategoryStructureUpdate", new object[] { HomeUsername, HomePassword, CategoryUpdates })[0];

        public void FullReSync_GetSendCategoryStructureUpdateAsync(string HomeUsername, string HomePassword, VideoProxyForFullUpdate[] CategoryUpdates) => FullReSync_GetSendCategoryStructureUpdateAsync(HomeUsername, HomePassword, CategoryUpdates, null);

        public void FullReSync_GetSendCategoryStructureUpdateAsync(string HomeUsername, string HomePassword, VideoProxyForFullUpdate[] CategoryUpdates, object userState)
        {
            if (FullReSync_GetSendCategoryStructureUpdateOperationCompleted == null) FullReSync_GetSendCategoryStructureUpdateOperationCompleted = OnFullReSync_GetSendCategoryStructureUpdateOperationCompleted;
            InvokeAsync("FullReSync_GetSendCategoryStructureUpdate", new object[] { HomeUsername, HomePassword, CategoryUpdates }, FullReSync_GetSendCategoryStructureUpdateOperationCompleted, userState);
        }

        private void OnFullReSync_GetSendCategoryStructureUpdateOperationCompleted(object arg)
        {
            if (FullReSync_GetSendCategoryStructureUpdateCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_GetSendCategoryStructureUpdateCompleted(this, new FullReSync_GetSendCategoryStructureUpdateCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "FullReSync_DeleteVideosPriorToDate", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool FullReSync_DeleteVideosPriorToDate(string HomeUsername, string HomePassword, DateTime DeletePriorToThis) => (bool)Invoke("FullReSync_DeleteVideosPriorToDate", new object[] { HomeUsername, HomePassword, DeletePriorToThis })[0];

        public void FullReSync_DeleteVideosPriorToDateAsync(string HomeUsername, string HomePassword, DateTime DeletePriorToThis) => FullReSync_DeleteVideosPriorToDateAsync(HomeUsername, HomePassword, DeletePriorToThis, null);

        public void FullReSync_DeleteVideosPriorToDateAsync(string HomeUsername, string HomePassword, DateTime DeletePriorToThis, object userState)
        {
            if (FullReSync_DeleteVideosPriorToDateOperationCompleted == null) FullReSync_DeleteVideosPriorToDateOperationCompleted = OnFullReSync_DeleteVideosPriorToDateOperationCompleted;
            InvokeAsync("FullReSync_DeleteVideosPriorToDate", new object[] { HomeUsername, HomePassword, DeletePriorToThis }, FullReSync_DeleteVideosPriorToDateOperationCompleted, userState);
        }

        private void OnFullReSync_DeleteVideosPriorToDateOperationCompleted(object arg)
        {
            if (FullReSync_DeleteVideosPriorToDateCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            FullReSync_DeleteVideosPriorToDateCompleted(this, new FullReSync_DeleteVideosPriorToDateCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "Sanity", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string Sanity() => (string)Invoke("Sanity", new object[0])[0];

        public void SanityAsync() => SanityAsync(null);

        public void SanityAsync(object userState)
        {
            if (SanityOperationCompleted == null) SanityOperationCompleted = OnSanityOperationCompleted;
            InvokeAsync("Sanity", new object[0], SanityOperationCompleted, userState);
        }

        private void OnSanityOperationCompleted(object arg)
        {
            if (SanityCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            SanityCompleted(this, new SanityCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetPartialDataPutInfoToAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutInfo GetPartialDataPutInfoToAzure(string username, string password, string target, string checksum, int partId, long partSize) => (PutInfo)Invoke("GetPartialDataPutInfoToAzure", new object[] { username, password, target, checksum, partId, partSize })[0];

        public void GetPartialDataPutInfoToAzureAsync(string username, string password, string target, string checksum, int partId, long partSize) => GetPartialDataPutInfoToAzureAsync(username, password, target, checksum, partId, partSize, null);

        public void GetPartialDataPutInfoToAzureAsync(string username, string password, string target, string checksum, int partId, long partSize, object userState)
        {
            if (GetPartialDataPutInfoToAzureOperationCompleted == null) GetPartialDataPutInfoToAzureOperationCompleted = OnGetPartialDataPutInfoToAzureOperationCompleted;
            InvokeAsync("GetPartialDataPutInfoToAzure", new object[] { username, password, target, checksum, partId, partSize }, GetPartialDataPutInfoToAzureOperationCompleted, userState);
        }

        private void OnGetPartialDataPutInfoToAzureOperationCompleted(object arg)
        {
            if (GetPartialDataPutInfoToAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetPartialDataPutInfoToAzureCompleted(this, new GetPartialDataPutInfoToAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "CommitPartialDataPutToAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool CommitPartialDataPutToAzure(string username, string password, string target, string checksum, int[] partIds) => (bool)Invoke("CommitPartialDataPutToAzure", new object[] { username, password, target, checksum, partIds })[0];

        public void CommitPartialDataPutToAzureAsync(string username, string password, string target, string checksum, int[] partIds) => CommitPartialDataPutToAzureAsync(username, password, target, checksum, partIds, null);

        public void CommitPartialDataPutToAzureAsync(string username, string password, string target, string checksum, int[] partIds, object userState)
        {
            if (CommitPartialDataPutToAzureOperationCompleted == null) CommitPartialDataPutToAzureOperationCompleted = OnCommitPartialDataPutToAzureOperationCompleted;
            InvokeAsync("CommitPartialDataPutToAzure", new object[] { username, password, target, checksum, partIds }, CommitPartialDataPutToAzureOperationCompleted, userState);
        }

        private void OnCommitPartialDataPutToAzureOperationCompleted(object arg)
        {
            if (CommitPartialDataPutToAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            CommitPartialDataPutToAzureCompleted(this, new CommitPartialDataPutToAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "IsDataAvailableInAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool IsDataAvailableInAzure(string username, string password, string target, string checksum) => (bool)Invoke("IsDataAvailableInAzure", new object[] { username, password, target, checksum })[0];

        public void IsDataAvailableInAzureAsync(string username, string password, string target, string checksum) => IsDataAvailableInAzureAsync(username, password, target, checksum, null);

        public void IsDataAvailableInAzureAsync(string username, string password, string target, string checksum, object userState)
        {
            if (IsDataAvailableInAzureOperationCompleted == null) IsDataAvailableInAzureOperationCompleted = OnIsDataAvailableInAzureOperationCompleted;
            InvokeAsync("IsDataAvailableInAzure", new object[] { username, password, target, checksum }, IsDataAvailableInAzureOperationCompleted, userState);
        }

        private void OnIsDataAvailableInAzureOperationCompleted(object arg)
        {
            if (IsDataAvailableInAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            IsDataAvailableInAzureCompleted(this, new IsDataAvailableInAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetVideoLinkFromAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetVideoLinkFromAzure(string checksum, string username) => (string)Invoke("GetVideoLinkFromAzure", new object[] { checksum, username })[0];

        public void GetVideoLinkFromAzureAsync(string checksum, string username) => GetVideoLinkFromAzureAsync(checksum, username, null);

        public void GetVideoLinkFromAzureAsync(string checksum, string username, object userState)
        {
            if (GetVideoLinkFromAzureOperationCompleted == null) GetVideoLinkFromAzureOperationCompleted = OnGetVideoLinkFromAzureOperationCompleted;
            InvokeAsync("GetVideoLinkFromAzure", new object[] { checksum, username }, GetVideoLinkFromAzureOperationCompleted, userState);
        }

        private void OnGetVideoLinkFromAzureOperationCompleted(object arg)
        {
            if (GetVideoLinkFromAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetVideoLinkFromAzureCompleted(this, new GetVideoLinkFromAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetEmbeddedVideoLinkFromAzure", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetEmbeddedVideoLinkFromAzure(string checksum, string username) => (string)Invoke("GetEmbeddedVideoLinkFromAzure", new object[] { checksum, username })[0];

        public void GetEmbeddedVideoLinkFromAzureAsync(string checksum, string username) => GetEmbeddedVideoLinkFromAzureAsync(checksum, username, null);

        public void GetEmbeddedVideoLinkFromAzureAsync(string checksum, string username, object userState)
        {
            if (GetEmbeddedVideoLinkFromAzureOperationCompleted == null) GetEmbeddedVideoLinkFromAzureOperationCompleted = OnGetEmbeddedVideoLinkFromAzureOperationCompleted;
            InvokeAsync("GetEmbeddedVideoLinkFromAzure", new object[] { checksum, username }, GetEmbeddedVideoLinkFromAzureOperationCompleted, userState);
        }

        private void OnGetEmbeddedVideoLinkFromAzureOperationCompleted(object arg)
        {
            if (GetEmbeddedVideoLinkFromAzureCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetEmbeddedVideoLinkFromAzureCompleted(this, new GetEmbeddedVideoLinkFromAzureCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetPartialDataUploadInfo", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutInfo GetPartialDataUploadInfo(string username, string password, string containerName, string identifier, int partId, long partSize) => (PutInfo)Invoke("GetPartialDataUploadInfo", new object[] { username, password, containerName, identifier, partId, partSize })[0];

        public void GetPartialDataUploadInfoAsync(string username, string password, string containerName, string identifier, int partId, long partSize) => GetPartialDataUploadInfoAsync(username, password, containerName, identifier, partId, partSize, null);

        public void GetPartialDataUploadInfoAsync(string username, string password, string containerName, string identifier, int partId, long partSize, object userState)
        {
            if (GetPartialDataUploadInfoOperationCompleted == null) GetPartialDataUploadInfoOperationCompleted = OnGetPartialDataUploadInfoOperationCompleted;
            InvokeAsync("GetPartialDataUploadInfo", new object[] { username, password, containerName, identifier, partId, partSize }, GetPartialDataUploadInfoOperationCompleted, userState);
        }

        private void OnGetPartialDataUploadInfoOperationCompleted(object arg)
        {
            if (GetPartialDataUploadInfoCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetPartialDataUploadInfoCompleted(this, new GetPartialDataUploadInfoCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "CommitAllPartialDataToCloud", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool CommitAllPartialDataToCloud(string username, string password, string containerName, string identifier, int[] partIds) => (bool)Invoke("CommitAllPartialDataToCloud", new object[] { username, password, containerName, identifier, partIds })[0];

        public void CommitAllPartialDataToCloudAsync(string username, string password, string containerName, string identifier, int[] partIds) => CommitAllPartialDataToCloudAsync(username, password, containerName, identifier, partIds, null);

        public void CommitAllPartialDataToCloudAsync(string username, string password, string containerName, string identifier, int[] partIds, object userState)
        {
            if (CommitAllPartialDataToCloudOperationCompleted == null) CommitAllPartialDataToCloudOperationCompleted = OnCommitAllPartialDataToCloudOperationCompleted;
            InvokeAsync("CommitAllPartialDataToCloud", new object[] { username, password, containerName, identifier, partIds }, CommitAllPartialDataToCloudOperationCompleted, userState);
        }

        private void OnCommitAllPartialDataToCloudOperationCompleted(object arg)
        {
            if (CommitAllPartialDataToCloudCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            CommitAllPartialDataToCloudCompleted(this, new CommitAllPartialDataToCloudCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "InitiateUpload", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public RequestPartUploadResponse InitiateUpload(string username, string password, string containerName, string identifier, CvFileType fileType) => (RequestPartUploadResponse)Invoke("InitiateUpload", new object[] { username, password, containerName, identifier, fileType })[0];

        public void InitiateUploadAsync(string username, string password, string containerName, string identifier, CvFileType fileType) => InitiateUploadAsync(username, password, containerName, identifier, fileType, null);

        public void InitiateUploadAsync(string username, string password, string containerName, string identifier, CvFileType fileType, object userState)
        {
            if (InitiateUploadOperationCompleted == null) InitiateUploadOperationCompleted = OnInitiateUploadOperationCompleted;
            InvokeAsync("InitiateUpload", new object[] { username, password, containerName, identifier, fileType }, InitiateUploadOperationCompleted, userState);
        }

        private void OnInitiateUploadOperationCompleted(object arg)
        {
            if (InitiateUploadCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            InitiateUploadCompleted(this, new InitiateUploadCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "GetPartUploadInfo", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public PutPartUploadResponse GetPartUploadInfo(string username, string password, string uploadId, string containerName, string identifier, int partId, long partSize, CvFileType fileType) => (PutPartUploadResponse)Invoke("GetPartUploadInfo", new object[] { username, password, uploadId, containerName, identifier, partId, partSize, fileType })[0];

        public void GetPartUploadInfoAsync(string username, string password, string uploadId, string containerName, string identifier, int partId, long partSize, CvFileType fileType) => GetPartUploadInfoAsync(username, password, uploadId, containerName, identifier, partId, partSize, fileType, null);

        public void GetPartUploadInfoAsync(string username, string password, string uploadId, string containerName, string identifier, int partId, long partSize, CvFileType fileType, object userState)
        {
            if (GetPartUploadInfoOperationCompleted == null) GetPartUploadInfoOperationCompleted = OnGetPartUploadInfoOperationCompleted;
            InvokeAsync("GetPartUploadInfo", new object[] { username, password, uploadId, containerName, identifier, partId, partSize, fileType }, GetPartUploadInfoOperationCompleted, userState);
        }

        private void OnGetPartUploadInfoOperationCompleted(object arg)
        {
            if (GetPartUploadInfoCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            GetPartUploadInfoCompleted(this, new GetPartUploadInfoCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        [SoapDocumentMethod(ServiceNamespace + "CompleteUpload", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public bool CompleteUpload(string username, string password, string uploadId, string containerName, string identifier, Part[] parts, CvFileType fileType) => (bool)Invoke("CompleteUpload", new object[] { username, password, uploadId, containerName, identifier, parts, fileType })[0];

        public void CompleteUploadAsync(string username, string password, string uploadId, string containerName, string identifier, Part[] parts, CvFileType fileType) => CompleteUploadAsync(username, password, uploadId, containerName, identifier, parts, fileType, null);

        public void CompleteUploadAsync(string username, string password, string uploadId, string containerName, string identifier, Part[] parts, CvFileType fileType, object userState)
        {
            if (CompleteUploadOperationCompleted == null) CompleteUploadOperationCompleted = OnCompleteUploadOperationCompleted;
            InvokeAsync("CompleteUpload", new object[] { username, password, uploadId, containerName, identifier, parts, fileType }, CompleteUploadOperationCompleted, userState);
        }

        private void OnCompleteUploadOperationCompleted(object arg)
        {
            if (CompleteUploadCompleted == null) return;
            var a = (InvokeCompletedEventArgs)arg;
            CompleteUploadCompleted(this, new CompleteUploadCompletedEventArgs(a.Results, a.Error, a.Cancelled, a.UserState));
        }

        public new void CancelAsync(object userState)
        {
            base.CancelAsync(userState);
        }

        private bool IsLocalFileSystemWebService(string url)
        {
            if (url == null || url == string.Empty)
            {
                return false;
            }
            var uri = new Uri(url);
            return uri.Port >= 1024 && string.Compare(uri.Host, "localHost", StringComparison.OrdinalIgnoreCase) == 0;
        }
    }
}
