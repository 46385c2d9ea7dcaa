namespace ElvaRia.MediaStore.Components.StoreService {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class AccountResult {
        
        private bool successfulField;
        
        private string messageField;
        
        private string userGuidField;
        
        private string usernameField;
        
        private string emailField;
        
        private string passwordField;
        
        public bool Successful {
            get {
                return this.successfulField;
            }
            set {
                this.successfulField = value;
            }
        }
        
        public string Message {
            get {
                return this.messageField;
            }
            set {
                this.messageField = value;
            }
        }
        
        public string UserGuid {
            get {
                return this.userGuidField;
            }
            set {
                this.userGuidField = value;
            }
        }
        
        public string Username {
            get {
                return this.usernameField;
            }
            set {
                this.usernameField = value;
            }
        }
        
        public string Email {
            get {
                return this.emailField;
            }
            set {
                this.emailField = value;
            }
        }
        
        public string Password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class BasicServiceCustomer {
        
        private int customerCrmIdField;
        
        private string customerNameField;
        
        private int cvcCountryIdField;
        
        public int CustomerCrmId {
            get {
                return this.customerCrmIdField;
            }
            set {
                this.customerCrmIdField = value;
            }
        }
        
        public string CustomerName {
            get {
                return this.customerNameField;
            }
            set {
                this.customerNameField = value;
            }
        }
        
        public int CvcCountryId {
            get {
                return this.cvcCountryIdField;
            }
            set {
                this.cvcCountryIdField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class GetCustomerInformationResponseModel {
        
        private string customerGuidField;
        
        private int cvcCustomerIdField;
        
        private string customerNameField;
        
        private string countryCodeField;
        
        private string institutionField;
        
        public string CustomerGuid {
            get {
                return this.customerGuidField;
            }
            set {
                this.customerGuidField = value;
            }
        }
        
        public int CvcCustomerId {
            get {
                return this.cvcCustomerIdField;
            }
            set {
                this.cvcCustomerIdField = value;
            }
        }
        
        public string CustomerName {
            get {
                return this.customerNameField;
            }
            set {
                this.customerNameField = value;
            }
        }
        
        public string CountryCode {
            get {
                return this.countryCodeField;
            }
            set {
                this.countryCodeField = value;
            }
        }
        
        public string Institution {
            get {
                return this.institutionField;
            }
            set {
                this.institutionField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class CynoBexStoreError {
        
        private string instanceGuidField;
        
        private System.DateTime dateField;
        
        private int codeField;
        
        private string messageField;
        
        public string InstanceGuid {
            get {
                return this.instanceGuidField;
            }
            set {
                this.instanceGuidField = value;
            }
        }
        
        public System.DateTime Date {
            get {
                return this.dateField;
            }
            set {
                this.dateField = value;
            }
        }
        
        public int Code {
            get {
                return this.codeField;
            }
            set {
                this.codeField = value;
            }
        }
        
        public string Message {
            get {
                return this.messageField;
            }
            set {
                this.messageField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class BaseResponseModelOfGetCustomerInformationResponseModel {
        
        private bool isValidField;
        
        private CynoBexStoreError errorField;
        
        private GetCustomerInformationResponseModel resultField;
        
        public bool IsValid {
            get {
                return this.isValidField;
            }
            set {
                this.isValidField = value;
            }
        }
        
        public CynoBexStoreError Error {
            get {
                return this.errorField;
            }
            set {
                this.errorField = value;
            }
        }
        
        public GetCustomerInformationResponseModel Result {
            get {
                return this.resultField;
            }
            set {
                this.resultField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class User {
        
        private string userGuidField;
        
        private string emailField;
        
        private string usernameField;
        
        private int roleIdField;
        
        private UserRole modeField;
        
        private UserRole roleField;
        
        private string customerGuidField;
        
        private string firstnameField;
        
        private string surnameField;
        
        private string titleField;
        
        private string passwordField;
        
        private bool changePasswordField;
        
        private System.DateTime dateCreatedField;
        
        public string UserGuid {
            get {
                return this.userGuidField;
            }
            set {
                this.userGuidField = value;
            }
        }
        
        public string Email {
            get {
                return this.emailField;
            }
            set {
                this.emailField = value;
            }
        }
        
        public string Username {
            get {
                return this.usernameField;
            }
            set {
                this.usernameField = value;
            }
        }
        
        public int RoleId {
            get {
                return this.roleIdField;
            }
            set {
                this.roleIdField = value;
            }
        }
        
        public UserRole Mode {
            get {
                return this.modeField;
            }
            set {
                this.modeField = value;
            }
        }
        
        public UserRole Role {
            get {
                return this.roleField;
            }
            set {
                this.roleField = value;
            }
        }
        
        public string CustomerGuid {
            get {
                return this.customerGuidField;
            }
            set {
                this.customerGuidField = value;
            }
        }
        
        public string Firstname {
            get {
                return this.firstnameField;
            }
            set {
                this.firstnameField = value;
            }
        }
        
        public string Surname {
            get {
                return this.surnameField;
            }
            set {
                this.surnameField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        public string Password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
            }
        }
        
        public bool ChangePassword {
            get {
                return this.changePasswordField;
            }
            set {
                this.changePasswordField = value;
            }
        }
        
        public System.DateTime DateCreated {
            get {
                return this.dateCreatedField;
            }
            set {
                this.dateCreatedField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class AssetPurchaseDetails {
        
        private string assetGuidField;
        
        private string titleField;
        
        private string seriesField;
        
        private string seriesTitleField;
        
        private int cvcVideoIdField;
        
        private string cvcVideoIdLabelField;
        
        private int fileSizeField;
        
        private string fileSizeLabelField;
        
        private string priceGuidField;
        
        private double priceValueField;
        
        private string priceLabelField;
        
        private bool isTermUpdateField;
        
        private bool hasBeenDownloadedField;
        
        public string AssetGuid {
            get {
                return this.assetGuidField;
            }
            set {
                this.assetGuidField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        public string Series {
            get {
                return this.seriesField;
            }
            set {
                this.seriesField = value;
            }
        }
        
        public string SeriesTitle {
            get {
                return this.seriesTitleField;
            }
            set {
                this.seriesTitleField = value;
            }
        }
        
        public int CvcVideoId {
            get {
                return this.cvcVideoIdField;
            }
            set {
                this.cvcVideoIdField = value;
            }
        }
        
        public string CvcVideoIdLabel {
            get {
                return this.cvcVideoIdLabelField;
            }
            set {
                this.cvcVideoIdLabelField = value;
            }
        }
        
        public int FileSize {
            get {
                return this.fileSizeField;
            }
            set {
                this.fileSizeField = value;
            }
        }
        
        public string FileSizeLabel {
            get {
                return this.fileSizeLabelField;
            }
            set {
                this.fileSizeLabelField = value;
            }
        }
        
        public string PriceGuid {
            get {
                return this.priceGuidField;
            }
            set {
                this.priceGuidField = value;
            }
        }
        
        public double PriceValue {
            get {
                return this.priceValueField;
            }
            set {
                this.priceValueField = value;
            }
        }
        
        public string PriceLabel {
            get {
                return this.priceLabelField;
            }
            set {
                this.priceLabelField = value;
            }
        }
        
        public bool IsTermUpdate {
            get {
                return this.isTermUpdateField;
            }
            set {
                this.isTermUpdateField = value;
            }
        }
        
        public bool HasBeenDownloaded {
            get {
                return this.hasBeenDownloadedField;
            }
            set {
                this.hasBeenDownloadedField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class IntendedAudience {
        
        private int audienceCodeField;
        
        private string audienceFromField;
        
        private string audienceToField;
        
        public int AudienceCode {
            get {
                return this.audienceCodeField;
            }
            set {
                this.audienceCodeField = value;
            }
        }
        
        public string AudienceFrom {
            get {
                return this.audienceFromField;
            }
            set {
                this.audienceFromField = value;
            }
        }
        
        public string AudienceTo {
            get {
                return this.audienceToField;
            }
            set {
                this.audienceToField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class Price {
        
        private string priceGuidField;
        
        private double priceValueField;
        
        private string currencyNameField;
        
        public string PriceGuid {
            get {
                return this.priceGuidField;
            }
            set {
                this.priceGuidField = value;
            }
        }
        
        public double PriceValue {
            get {
                return this.priceValueField;
            }
            set {
                this.priceValueField = value;
            }
        }
        
        public string CurrencyName {
            get {
                return this.currencyNameField;
            }
            set {
                this.currencyNameField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class PackageRelation {
        
        private string assetGuidField;
        
        private string relationGuidField;
        
        private Package packageField;
        
        private Price priceField;
        
        public string AssetGuid {
            get {
                return this.assetGuidField;
            }
            set {
                this.assetGuidField = value;
            }
        }
        
        public string RelationGuid {
            get {
                return this.relationGuidField;
            }
            set {
                this.relationGuidField = value;
            }
        }
        
        public Package Package {
            get {
                return this.packageField;
            }
            set {
                this.packageField = value;
            }
        }
        
        public Price Price {
            get {
                return this.priceField;
            }
            set {
                this.priceField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class BasicVideoResource {
        
        private string resourceGuidField;
        
        private string titleField;
        
        private int fileSizeField;
        
        public string ResourceGuid {
            get {
                return this.resourceGuidField;
            }
            set {
                this.resourceGuidField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        public int FileSize {
            get {
                return this.fileSizeField;
            }
            set {
                this.fileSizeField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class BasicVideoChapter {
        
        private string chapterGuidField;
        
        private string titleField;
        
        private int chapterNumberField;
        
        private int timeInSecondsField;
        
        private string thumbnailUrlField;
        
        public string ChapterGuid {
            get {
                return this.chapterGuidField;
            }
            set {
                this.chapterGuidField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        public int ChapterNumber {
            get {
                return this.chapterNumberField;
            }
            set {
                this.chapterNumberField = value;
            }
        }
        
        public int TimeInSeconds {
            get {
                return this.timeInSecondsField;
            }
            set {
                this.timeInSecondsField = value;
            }
        }
        
        public string ThumbnailUrl {
            get {
                return this.thumbnailUrlField;
            }
            set {
                this.thumbnailUrlField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DetailedAsset))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class Asset {
        
        private string assetGuidField;
        
        private string titleField;
        
        private string descriptionField;
        
        private string imageField;
        
        private int downloadsField;
        
        private string subjectGuidField;
        
        private string subjectNameField;
        
        private string seriesGuidField;
        
        private string seriesNameField;
        
        private string filesizeField;
        
        private string libraryGuidField;
        
        private string libraryNameField;
        
        private string libraryInstitutionField;
        
        private string libraryTermField;
        
        private bool hasBeenDownloadedField;
        
        private bool hasClosedCaptionField;
        
        private bool isAvailableField;
        
        private bool isDeletedField;
        
        public string AssetGuid {
            get {
                return this.assetGuidField;
            }
            set {
                this.assetGuidField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        public string Image {
            get {
                return this.imageField;
            }
            set {
                this.imageField = value;
            }
        }
        
        public int Downloads {
            get {
                return this.downloadsField;
            }
            set {
                this.downloadsField = value;
            }
        }
        
        public string SubjectGuid {
            get {
                return this.subjectGuidField;
            }
            set {
                this.subjectGuidField = value;
            }
        }
        
        public string SubjectName {
            get {
                return this.subjectNameField;
            }
            set {
                this.subjectNameField = value;
            }
        }
        
        public string SeriesGuid {
            get {
                return this.seriesGuidField;
            }
            set {
                this.seriesGuidField = value;
            }
        }
        
        public string SeriesName {
            get {
                return this.seriesNameField;
            }
            set {
                this.seriesNameField = value;
            }
        }
        
        public string Filesize {
            get {
                return this.filesizeField;
            }
            set {
                this.filesizeField = value;
            }
        }
        
        public string LibraryGuid {
            get {
                return this.libraryGuidField;
            }
            set {
                this.libraryGuidField = value;
            }
        }
        
        public string LibraryName {
            get {
                return this.libraryNameField;
            }
            set {
                this.libraryNameField = value;
            }
        }
        
        public string LibraryInstitution {
            get {
                return this.libraryInstitutionField;
            }
            set {
                this.libraryInstitutionField = value;
            }
        }
        
        public string LibraryTerm {
            get {
                return this.libraryTermField;
            }
            set {
                this.libraryTermField = value;
            }
        }
        
        public bool HasBeenDownloaded {
            get {
                return this.hasBeenDownloadedField;
            }
            set {
                this.hasBeenDownloadedField = value;
            }
        }
        
        public bool HasClosedCaption {
            get {
                return this.hasClosedCaptionField;
            }
            set {
                this.hasClosedCaptionField = value;
            }
        }
        
        public bool IsAvailable {
            get {
                return this.isAvailableField;
            }
            set {
                this.isAvailableField = value;
            }
        }
        
        public bool IsDeleted {
            get {
                return this.isDeletedField;
            }
            set {
                this.isDeletedField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class DetailedAsset : Asset {
        
        private string distributorGuidField;
        
        private string distributorNameField;
        
        private string publisherField;
        
        private string creatorField;
        
        private string classificationField;
        
        private string productionYearField;
        
        private string durationField;
        
        private string priceGuidField;
        
        private double priceField;
        
        private string keywordsField;
        
        private string filenameField;
        
        private string itemCodeField;
        
        private string trackingCodeField;
        
        private int cvcVideoIdField;
        
        private bool isVideoPreviewEnabledField;
        
        private bool areResourcesAvailableField;
        
        private string producedInField;
        
        private string tagsStringField;
        
        private System.DateTime dateCreatedField;
        
        private BasicVideoChapter[] chaptersField;
        
        private BasicVideoResource[] resourcesField;
        
        private int veaVideoIdField;
        
        private string veaResourceUrlField;
        
        private PackageRelation[] packageRelationsField;
        
        private IntendedAudience intendedAudienceField;
        
        public string DistributorGuid {
            get {
                return this.distributorGuidField;
            }
            set {
                this.distributorGuidField = value;
            }
        }
        
        public string DistributorName {
            get {
                return this.distributorNameField;
            }
            set {
                this.distributorNameField = value;
            }
        }
        
        public string Publisher {
            get {
                return this.publisherField;
            }
            set {
                this.publisherField = value;
            }
        }
        
        public string Creator {
            get {
                return this.creatorField;
            }
            set {
                this.creatorField = value;
            }
        }
        
        public string Classification {
            get {
                return this.classificationField;
            }
            set {
                this.classificationField = value;
            }
        }
        
        public string ProductionYear {
            get {
                return this.productionYearField;
            }
            set {
                this.productionYearField = value;
            }
        }
        
        public string Duration {
            get {
                return this.durationField;
            }
            set {
                this.durationField = value;
            }
        }
        
        public string PriceGuid {
            get {
                return this.priceGuidField;
            }
            set {
                this.priceGuidField = value;
            }
        }
        
        public double Price {
            get {
                return this.priceField;
            }
            set {
                this.priceField = value;
            }
        }
        
        public string Keywords {
            get {
                return this.keywordsField;
            }
            set {
                this.keywordsField = value;
            }
        }
        
        public string Filename {
            get {
                return this.filenameField;
            }
            set {
                this.filenameField = value;
            }
        }
        
        public string ItemCode {
            get {
                return this.itemCodeField;
            }
            set {
                this.itemCodeField = value;
            }
        }
        
        public string TrackingCode {
            get {
                return this.trackingCodeField;
            }
            set {
                this.trackingCodeField = value;
            }
        }
        
        public int CvcVideoId {
            get {
                return this.cvcVideoIdField;
            }
            set {
                this.cvcVideoIdField = value;
            }
        }
        
        public bool IsVideoPreviewEnabled {
            get {
                return this.isVideoPreviewEnabledField;
            }
            set {
                this.isVideoPreviewEnabledField = value;
            }
        }
        
        public bool AreResourcesAvailable {
            get {
                return this.areResourcesAvailableField;
            }
            set {
                this.areResourcesAvailableField = value;
            }
        }
        
        public string ProducedIn {
            get {
                return this.producedInField;
            }
            set {
                this.producedInField = value;
            }
        }
        
        public string TagsString {
            get {
                return this.tagsStringField;
            }
            set {
                this.tagsStringField = value;
            }
        }
        
        public System.DateTime DateCreated {
            get {
                return this.dateCreatedField;
            }
            set {
                this.dateCreatedField = value;
            }
        }
        
        public BasicVideoChapter[] Chapters {
            get {
                return this.chaptersField;
            }
            set {
                this.chaptersField = value;
            }
        }
        
        public BasicVideoResource[] Resources {
            get {
                return this.resourcesField;
            }
            set {
                this.resourcesField = value;
            }
        }
        
        public int VeaVideoId {
            get {
                return this.veaVideoIdField;
            }
            set {
                this.veaVideoIdField = value;
            }
        }
        
        public string VeaResourceUrl {
            get {
                return this.veaResourceUrlField;
            }
            set {
                this.veaResourceUrlField = value;
            }
        }
        
        public PackageRelation[] PackageRelations {
            get {
                return this.packageRelationsField;
            }
            set {
                this.packageRelationsField = value;
            }
        }
        
        public IntendedAudience IntendedAudience {
            get {
                return this.intendedAudienceField;
            }
            set {
                this.intendedAudienceField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://storeservices.elvaria.com.au")]
    public partial class Package {
        
        private string packageGuidField;
        
        private string nameField;
        
        private string codeField;
        
        private string coverImageField;
        
        private int assetCountField;
        
        private int totalFileSizeField;
        
        private bool isAvailableField;
        
        public string PackageGuid {
            get {
                return this.packageGuidField;
            }
            set {
                this.packageGuidField = value;
            }
        }
        
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        public string Code {
            get {
                return this.codeField;
            }
            set {
                this.codeField = value;
            }
        }
        
        public string CoverImage {
            get {
                return this.coverImageField;
            }
            set {
                this.coverImageField = value;
            }
        }
        
        public int AssetCount {
            get {
                return this.assetCountField;
            }
            set {
                this.assetCountField = value;
            }
        }
        
        public int TotalFileSize {
            get {
                return this.totalFileSizeField;
            }
            set {
                this.totalFileSizeField = value;
            }
        }
        
        public bool IsAvailable {
            get {
                return this.isAvailableField;
            }
            set {
                this.isAvailableField = value;
            }
        }
    }
}
