namespace ElvaRia.Upload.Components.au.com.elvaria.home
{
    using System;
    using System.ComponentModel;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;

    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbCompletedEventHandler(object sender, SyncLybraryServerDbCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDb_TestUploadCompletedEventHandler(object sender, SyncLybraryServerDb_TestUploadCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadResourceCheckCompletedEventHandler(object sender, SyncLybraryServerUploadResourceCheckCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadCoverImageCheckV2CompletedEventHandler(object sender, SyncLybraryServerUploadCoverImageCheckV2CompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadCoverImageCheckCompletedEventHandler(object sender, SyncLybraryServerUploadCoverImageCheckCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadChapterThumbnailCheckCompletedEventHandler(object sender, SyncLybraryServerUploadChapterThumbnailCheckCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadSubtitleCheckCompletedEventHandler(object sender, SyncLybraryServerUploadSubtitleCheckCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerVideoUploadLocationCompletedEventHandler(object sender, SyncLybraryServerVideoUploadLocationCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadRequestCompletedEventHandler(object sender, SyncLybraryServerUploadRequestCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadRequestWithChapterCompletedEventHandler(object sender, SyncLybraryServerUploadRequestWithChapterCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadChapterThumbnailCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadCoverImageCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadCoverImageV2CompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadResourceCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerUploadSubtitleCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerGetUploadedVideosCompletedEventHandler(object sender, SyncLybraryServerGetUploadedVideosCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbUpdateCategoriesCompletedEventHandler(object sender, SyncLybraryServerDbUpdateCategoriesCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbUpdateCategories_testCompletedEventHandler(object sender, SyncLybraryServerDbUpdateCategories_testCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbAddVideosCompletedEventHandler(object sender, SyncLybraryServerDbAddVideosCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbMovedVideosCompletedEventHandler(object sender, SyncLybraryServerDbMovedVideosCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbMovedVideos_testCompletedEventHandler(object sender, SyncLybraryServerDbMovedVideos_testCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbDeleteVideosCompletedEventHandler(object sender, SyncLybraryServerDbDeleteVideosCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbDeleteVideosById_TestCompletedEventHandler(object sender, SyncLybraryServerDbDeleteVideosById_TestCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerDbDeleteVideosByIdCompletedEventHandler(object sender, SyncLybraryServerDbDeleteVideosByIdCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void UpdateCustomerForCentralCompletedEventHandler(object sender, UpdateCustomerForCentralCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void UpdateCustomerCreditsHoursForCentralCompletedEventHandler(object sender, UpdateCustomerCreditsHoursForCentralCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void UpdateCustomerStorageHoursForCentralCompletedEventHandler(object sender, UpdateCustomerStorageHoursForCentralCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SanityCompletedEventHandler(object sender, SanityCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void GetVideoLinkIdForLibraryCompletedEventHandler(object sender, GetVideoLinkIdForLibraryCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void GetVideoLinkIdForLibraryAzureCompletedEventHandler(object sender, GetVideoLinkIdForLibraryAzureCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void GetVideoLinkIdForPrimaryCompletedEventHandler(object sender, GetVideoLinkIdForPrimaryCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SecuritySettingsForLibraryCompletedEventHandler(object sender, SecuritySettingsForLibraryCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SecuritySettingsForLibraryV2CompletedEventHandler(object sender, SecuritySettingsForLibraryV2CompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SecuritySettingsForLibraryCacheCompletedEventHandler(object sender, SecuritySettingsForLibraryCacheCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void ValidateAccountForLibraryCompletedEventHandler(object sender, ValidateAccountForLibraryCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void UploadUsersForLibraryCompletedEventHandler(object sender, UploadUsersForLibraryCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void IsDataAvailableInAzureCompletedEventHandler(object sender, IsDataAvailableInAzureCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void GetVideoListCompletedEventHandler(object sender, GetVideoListCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerVideoUploadLocationAzureCompletedEventHandler(object sender, SyncLybraryServerVideoUploadLocationAzureCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerVideoUploadLocationToAzureCompletedEventHandler(object sender, SyncLybraryServerVideoUploadLocationToAzureCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void SyncLybraryServerVideoUploadConfirmAzureCompletedEventHandler(object sender, SyncLybraryServerVideoUploadConfirmAzureCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void InitiateUploadCompletedEventHandler(object sender, InitiateUploadCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void UploadRollXlCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    public delegate void ManualOnlineUpdateCompletedEventHandler(object sender, ManualOnlineUpdateCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.3761.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://home.elvaria.com.au/")]
    public enum Roles {
        
        Guest,

        Student,
        
        Teacher,
        
        Admin,

        GroupAdmin,

        MasterAdmin,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.3761.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://home.elvaria.com.au/")]
    public enum GroupTypes {
        
        SchoolYearGroup,
        
        SchoolClassGroup,
        
        SchoolTutorialGroup,
    }
}
