using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

// XML data types of the wsAdmin SOAP service, in the form wsdl.exe generates them; only the members
// that the callers in this product use.
namespace ElvaRia.Upload.Components.au.com.elvaria.home
{
    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Id
    {
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Videos
    {
        public bool IsDirty { get; set; }

        public Video[] VideoElements { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Video
    {
        public int LocalId { get; set; }

        public Guid Checksum { get; set; }

        public VideoAttributes Attributes { get; set; }

        public Category Category { get; set; }

        public Tag[] Tags { get; set; }

        public VideoChapter[] Chapters { get; set; }

        public ProductionInfo Production { get; set; }

        public ProtectionInfo Protection { get; set; }

        public RatingInfo Rating { get; set; }

        public Resource[] Resources { get; set; }

        public VideoInfo Summary { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoAttributes
    {
        public string Attributes { get; set; }

        public string Image { get; set; }

        public string ObjectType { get; set; }

        public string Permission { get; set; }

        public string Source { get; set; }

        public string Url { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoInfo
    {
        public string Title { get; set; }

        public string Description { get; set; }

        public string Duration { get; set; }

        public string Procucer { get; set; }

        public string Year { get; set; }

        public string Series { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoChapter
    {
        public string Id { get; set; }

        public int Chapter { get; set; }

        public string Checksum { get; set; }

        public int FileSize { get; set; }

        public string FileType { get; set; }

        public int Permission { get; set; }

        public string Status { get; set; }

        public string Thumbnail { get; set; }

        public int Time { get; set; }

        public string Title { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Category
    {
        public int LocalId { get; set; }

        public int LocalParentId { get; set; }

        public string Description { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Tag
    {
        public string Title { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Resource
    {
        public string Id { get; set; }

        public string Checksum { get; set; }

        public string Filename { get; set; }

        public int Filesize { get; set; }

        public int Order { get; set; }

        public string Title { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class ProductionInfo
    {
        public string Code { get; set; }

        public string Copyright { get; set; }

        public string Distributor { get; set; }

        public string Grade { get; set; }

        public string Location { get; set; }

        public string Publisher { get; set; }

        public string Source { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class ProtectionInfo
    {
        public string License { get; set; }

        public string LicenseKey { get; set; }

        public string ProtectionKey { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class RatingInfo
    {
        public string Audience { get; set; }

        public string Rating { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class User
    {
        public string Username { get; set; }

        public string Password { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Licence
    {
        public User AdminUser { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Settings
    {
        public Options Options { get; set; }

        public Referrers Referrers { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Options
    {
        public bool IsAnonymousEnabled { get; set; }

        public bool IsReferrerEnabled { get; set; }

        public bool IsCacheEnabled { get; set; }

        public string CacheServerLocation { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Referrers
    {
        public Referrer[] Allowed { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Referrer
    {
        public string Url { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class CustomerInfo
    {
        public Guid CustomerGuid { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Header
    {
        public string Key { get; set; }

        public string Value { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class PutInfo
    {
        public string Url { get; set; }

        public string HttpMethod { get; set; }

        public Header[] Headers { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class RequestPartUploadResponse
    {
        public string UploadId { get; set; }

        public long MinChunkSize { get; set; }

        public long MaxChunkSize { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class PutPartUploadResponse
    {
        public string Url { get; set; }

        public string HttpMethod { get; set; }

        public Header[] Headers { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class Part
    {
        public int PartNumber { get; set; }

        public string ETag { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoProxyForFullUpdate
    {
        public Guid VideoChecksum { get; set; }

        public int LocalCategoryId { get; set; }

        public string CategoryDescription { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoLinkSummaryList
    {
        public VideoLinkSummary[] Links { get; set; }
    }

    [GeneratedCode("System.Xml", "4.8.3761.0")]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://videolibrary.example/")]
    public partial class VideoLinkSummary
    {
        public string VideoId { get; set; }

        public string Link { get; set; }
    }
}
