using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The main information of one library record (a CV_Videos row).
    /// </summary>
    public interface ICvdbRecord
    {
        int ID { get; set; }
        string Title { get; set; }
        int Attributes { get; set; }
        int AudienceRatingID { get; set; }
        int CategoryID { get; set; }
        string CopyrightNotice { get; set; }
        string CoverImageFileName { get; set; }
        string Description { get; set; }
        string Distributor { get; set; }
        string Duration { get; set; }
        int GlobalID { get; set; }
        string GradeLevel { get; set; }
        string HomeDirectLink { get; set; }
        string HomeHtmlLink { get; set; }
        int HomeID { get; set; }
        int HomeStatus { get; set; }
        string Identifier { get; set; }
        int IntendedAudienceValue { get; set; }
        bool IsExportable { get; set; }
        string LicenseKey { get; set; }
        long LocationReference { get; set; }
        ClkPackage.ObjectType Package_Type { get; set; }
        int PermissionValue { get; set; }
        string Producer { get; set; }
        string ProtectedKey { get; set; }
        int ProtectedValue { get; set; }
        string Publisher { get; set; }
        int SeriesID { get; set; }
        string Source { get; set; }
        string SourceUrl { get; set; }
        string Year { get; set; }
        DateTime? DateBroadcast { get; set; }
    }

    public class CvdbRecord : ICvdbRecord
    {
        public CvdbRecord()
        {
        }

        public int ID { get; set; }
        public string Title { get; set; }
        public int Attributes { get; set; }
        public int AudienceRatingID { get; set; }
        public int CategoryID { get; set; }
        public string CopyrightNotice { get; set; }
        public string CoverImageFileName { get; set; }
        public string Description { get; set; }
        public string Distributor { get; set; }
        public string Duration { get; set; }
        public int GlobalID { get; set; }
        public string GradeLevel { get; set; }
        public string HomeDirectLink { get; set; }
        public string HomeHtmlLink { get; set; }
        public int HomeID { get; set; }
        public int HomeStatus { get; set; }
        public string Identifier { get; set; }
        public int IntendedAudienceValue { get; set; }
        public bool IsExportable { get; set; }
        public string LicenseKey { get; set; }
        public long LocationReference { get; set; }
        public ClkPackage.ObjectType Package_Type { get; set; }
        public int PermissionValue { get; set; }
        public string Producer { get; set; }
        public string ProtectedKey { get; set; }
        public int ProtectedValue { get; set; }
        public string Publisher { get; set; }
        public int SeriesID { get; set; }
        public string Source { get; set; }
        public string SourceUrl { get; set; }
        public string Year { get; set; }
        public DateTime? DateBroadcast { get; set; }

        /// <summary>
        /// HomeStatus bit 1: the record is synchronised with ElvaRia Online.
        /// </summary>
        public bool Synchronized
        {
            get { return this.HasStatus(CvDbConstants.HomeStatus.StatusOnline); }
            set { this.SetStatus(CvDbConstants.HomeStatus.StatusOnline, value); }
        }

        /// <summary>
        /// HomeStatus bit 4: the record's content has been uploaded.
        /// </summary>
        public bool Uploaded
        {
            get { return this.HasStatus(CvDbConstants.HomeStatus.Uploaded); }
            set { this.SetStatus(CvDbConstants.HomeStatus.Uploaded, value); }
        }

        /// <summary>
        /// HomeStatus bit 8: the cached copies of the uploaded content have been made.
        /// </summary>
        public bool CacheCreated
        {
            get { return this.HasStatus(CvDbConstants.HomeStatus.CacheCreated); }
            set { this.SetStatus(CvDbConstants.HomeStatus.CacheCreated, value); }
        }

        /// <summary>
        /// HomeStatus bit 16: the content could not be converted (038 loads these as incompatible).
        /// </summary>
        public bool CompressError
        {
            get { return this.HasStatus(CvDbConstants.HomeStatus.CompressError); }
            set { this.SetStatus(CvDbConstants.HomeStatus.CompressError, value); }
        }

        /// <summary>
        /// Discovery Education content, which is never uploaded: its source URL is the content
        /// provider's (the records 033 leaves out of the sync lists).
        /// </summary>
        public bool IsDiscoveryEducationContent
        {
            get { return string.Equals(this.SourceUrl, "http://home.vendor.example/", StringComparison.OrdinalIgnoreCase); }
        }

        private bool HasStatus(CvDbConstants.HomeStatus bit)
        {
            return (this.HomeStatus & (int)bit) > 0;
        }

        private void SetStatus(CvDbConstants.HomeStatus bit, bool on)
        {
            this.HomeStatus = on ? this.HomeStatus | (int)bit : this.HomeStatus & ~(int)bit;
        }

        /// <summary>
        /// The fields ElvaRia Online holds of a record, as one line (MetaValue's input). The Home*
        /// values are left out: they are what the sync itself writes back.
        /// </summary>
        internal virtual string GetMetaText()
        {
            return string.Join("|", this.ID, this.Title, this.CategoryID, this.SeriesID, (int)this.Package_Type, this.Year,
                this.Duration, this.Producer, this.Publisher, this.Distributor, this.Source, this.SourceUrl, this.Identifier,
                this.Description, this.GradeLevel, this.CopyrightNotice, this.IntendedAudienceValue, this.AudienceRatingID,
                this.PermissionValue, this.Attributes, this.IsExportable, this.ProtectedValue, this.ProtectedKey, this.LicenseKey,
                this.CoverImageFileName, this.DateBroadcast.HasValue ? this.DateBroadcast.Value.ToString("s", CultureInfo.InvariantCulture) : "");
        }

        /// <summary>
        /// The MD5 of the text as 32 upper-case hex digits.
        /// </summary>
        internal static string Signature(string text)
        {
            using (MD5 md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(text ?? string.Empty));
                return BitConverter.ToString(hash).Replace("-", string.Empty);
            }
        }
    }

    /// <summary>
    /// A file of a record: a video chapter, audio chapter, image, learning object or resource.
    /// </summary>
    public interface ICvdbChapter
    {
        int ID { get; set; }
        int RecordID { get; set; }
        string Title { get; set; }
        string Checksum { get; set; }
    }

    public interface ICvCategory
    {
        int ID { get; set; }
        string Title { get; set; }
        ICvCategory Parent { get; set; }
        List<ICvCategory> Children { get; }
        int HomeStatus { get; set; }
        int PermissionValue { get; set; }
        string MetaValue { get; }
    }

    public class CvCategory : ICvCategory
    {
        private readonly List<ICvCategory> children = new List<ICvCategory>();

        public CvCategory()
        {
        }

        public int ID { get; set; }
        public string Title { get; set; }
        public ICvCategory Parent { get; set; }
        public List<ICvCategory> Children { get { return this.children; } }
        public int HomeStatus { get; set; }
        public int PermissionValue { get; set; }

        /// <summary>
        /// The signature of the fields ElvaRia Online holds of a category (ID, title, parent,
        /// permission); it changes when one of them changes. HomeStatus, which the sync writes, is
        /// not part of it.
        /// </summary>
        public string MetaValue
        {
            get
            {
                return CvdbRecord.Signature(string.Join("|", this.ID, this.Title,
                    this.Parent == null ? 0 : this.Parent.ID, this.PermissionValue));
            }
        }
    }

    public class CvSeries
    {
        public CvSeries()
        {
        }

        public int ID { get; set; }
        public string Name { get; set; }
    }

    public class CvTag
    {
        public CvTag()
        {
        }

        public int ID { get; set; }
        public string Name { get; set; }
    }

    public class CvLesson
    {
        public CvLesson()
        {
        }

        public int ID { get; set; }
        public string Name { get; set; }
    }

    public static class CvDbConstants
    {
        /// <summary>
        /// The bits of CV_Videos.HomeStatus / CV_Categories.HomeStatus.
        /// </summary>
        [Flags]
        public enum HomeStatus
        {
            StatusOnline = 1,
            HaveCachedLinks = 2,
            Uploaded = 4,
            CacheCreated = 8,
            CompressError = 16,
        }
    }
}
