using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The library database (CVDB.mdb) as a typed DataSet, written by hand after the schema of 053's
    /// designer copy (name, namespace, locale, tables and cascading relations). ID columns count
    /// down from -1 in memory, so rows added here never clash with stored IDs; Database.Update puts
    /// the stored identity in their place and the cascades carry it to the child rows.
    /// A DBNull cell reads as null (strings) or 0 (numbers); IsBroadcastDateTimeNull tells them apart
    /// where a caller needs to.
    /// </summary>
    [System.ComponentModel.DesignerCategory("code")]
    public partial class ElvaRiaVideo : DataSet
    {
        public ElvaRiaVideo()
        {
            this.DataSetName = "ElvaRiaVideo";
            this.Prefix = "";
            this.Namespace = "http://tempuri.org/ElvaRiaVideo.xsd";
            this.Locale = new CultureInfo("en-US");
            this.CaseSensitive = false;
            this.EnforceConstraints = true;

            this.Tables.Add(this.CV_Videos = new CV_VideosDataTable());
            this.Tables.Add(this.CV_VideoChapters = new CV_VideoChaptersDataTable());
            this.Tables.Add(this.CV_Resources = new CV_ResourcesDataTable());
            this.Tables.Add(this.CV_ImageFiles = new CV_ImageFilesDataTable());
            this.Tables.Add(this.CV_AudioChapters = new CV_AudioChaptersDataTable());
            this.Tables.Add(this.CV_Categories = new CV_CategoriesDataTable());
            this.Tables.Add(this.CV_Series = new CV_SeriesDataTable());
            this.Tables.Add(this.CV_Tags = new CV_TagsDataTable());
            this.Tables.Add(this.CV_TagMaps = new CV_TagMapsDataTable());
            this.Tables.Add(this.CV_LearningObjectFiles = new CV_LearningObjectFilesDataTable());
            this.Tables.Add(this.CV_PodcastEpisodes = new CV_PodcastEpisodesDataTable());
            this.Tables.Add(this.CV_Lessons = new CV_LessonsDataTable());

            this.Relate("CV_CategoriesCV_Videos", this.CV_Categories.IDColumn, this.CV_Videos.CategoryIDColumn);
            this.Relate("CV_SeriesCV_Videos", this.CV_Series.IDColumn, this.CV_Videos.SeriesIDColumn);
            this.Relate("CV_VideosCV_VideoChapters", this.CV_Videos.IDColumn, this.CV_VideoChapters.VideoIDColumn);
            this.Relate("CV_VideosCV_Resources", this.CV_Videos.IDColumn, this.CV_Resources.VideoIDColumn);
            this.Relate("CV_VideosCV_ImageFiles", this.CV_Videos.IDColumn, this.CV_ImageFiles.ImageIDColumn);
            this.Relate("CV_VideosCV_AudioChapters", this.CV_Videos.IDColumn, this.CV_AudioChapters.AudioIDColumn);
            this.Relate("CV_VideosCV_TagMaps", this.CV_Videos.IDColumn, this.CV_TagMaps.VideoIDColumn);
            this.Relate("CV_TagsCV_TagMaps", this.CV_Tags.IDColumn, this.CV_TagMaps.TagIDColumn);
        }

        public CV_VideosDataTable CV_Videos { get; }
        public CV_VideoChaptersDataTable CV_VideoChapters { get; }
        public CV_ResourcesDataTable CV_Resources { get; }
        public CV_ImageFilesDataTable CV_ImageFiles { get; }
        public CV_AudioChaptersDataTable CV_AudioChapters { get; }
        public CV_CategoriesDataTable CV_Categories { get; }
        public CV_SeriesDataTable CV_Series { get; }
        public CV_TagsDataTable CV_Tags { get; }
        public CV_TagMapsDataTable CV_TagMaps { get; }
        public CV_LearningObjectFilesDataTable CV_LearningObjectFiles { get; }
        public CV_PodcastEpisodesDataTable CV_PodcastEpisodes { get; }
        public CV_LessonsDataTable CV_Lessons { get; }

        private void Relate(string name, DataColumn parent, DataColumn child)
        {
            ForeignKeyConstraint fkc = new ForeignKeyConstraint(name, parent, child);
            child.Table.Constraints.Add(fkc);
            fkc.AcceptRejectRule = AcceptRejectRule.None;
            fkc.DeleteRule = Rule.Cascade;
            fkc.UpdateRule = Rule.Cascade;
            this.Relations.Add(new DataRelation(name, parent, child, false));
        }

        #region Base types

        /// <summary>
        /// A typed table: enumerable as its rows (for LINQ), indexable, counted.
        /// </summary>
        public abstract class CvDataTable<TRow> : DataTable, IEnumerable<TRow> where TRow : DataRow
        {
            protected CvDataTable(string tableName) : base(tableName) { }

            public int Count { get { return this.Rows.Count; } }

            public TRow this[int index] { get { return (TRow)this.Rows[index]; } }

            protected DataColumn Column(string name, Type type)
            {
                DataColumn column = new DataColumn(name, type);
                this.Columns.Add(column);
                return column;
            }

            protected DataColumn Key(string name)
            {
                DataColumn column = this.Column(name, typeof(int));
                column.AutoIncrement = true;
                column.AutoIncrementSeed = -1;
                column.AutoIncrementStep = -1;
                column.AllowDBNull = false;
                this.PrimaryKey = new[] { column };
                return column;
            }

            public IEnumerator<TRow> GetEnumerator()
            {
                foreach (TRow row in this.Rows)
                    yield return row;
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                return this.GetEnumerator();
            }

            protected override Type GetRowType()
            {
                return typeof(TRow);
            }

            protected override DataTable CreateInstance()
            {
                return (DataTable)Activator.CreateInstance(this.GetType());
            }
        }

        public abstract class CvDataRow : DataRow
        {
            protected CvDataRow(DataRowBuilder builder) : base(builder) { }

            protected T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull)
                    return default(T);
                return value is T ? (T)value : (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
            }

            protected void Set(string column, object value)
            {
                this[column] = value ?? DBNull.Value;
            }
        }

        #endregion

        #region CV_Videos

        public class CV_VideosDataTable : CvDataTable<CV_VideosRow>
        {
            public CV_VideosDataTable() : base("CV_Videos")
            {
                this.Key("ID");
                foreach (string name in new[] { "CategoryID", "SeriesID", "ObjectTypeID" })
                    this.Column(name, typeof(int));
                foreach (string name in new[] { "VideoTitle", "CoverImageFile", "Duration", "ProdYear", "Producer", "Publisher",
                    "Distributor", "Source", "SourceURL", "ItemCode", "Description", "GradeLevel", "CopyrightNotice" })
                    this.Column(name, typeof(string));
                this.Column("LocationRef", typeof(double));
                this.Column("LicenseKey", typeof(string));
                this.Column("Protected", typeof(int));
                this.Column("ProtectedKey", typeof(string));
                foreach (string name in new[] { "Attributes", "Exportable", "IntendedAudienceValue", "AudienceRatingID",
                    "PermissionValue", "GlobalID", "HomeID", "HomeStatus" })
                    this.Column(name, typeof(int));
                this.Column("HomeURL", typeof(string));
                this.Column("HomeEmbeddedLink", typeof(string));
                this.Column("BroadcastDateTime", typeof(DateTime));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }
            public DataColumn CategoryIDColumn { get { return this.Columns["CategoryID"]; } }
            public DataColumn SeriesIDColumn { get { return this.Columns["SeriesID"]; } }

            public CV_VideosRow NewCV_VideosRow() { return (CV_VideosRow)this.NewRow(); }
            public void AddCV_VideosRow(CV_VideosRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_VideosRow(builder); }
        }

        public class CV_VideosRow : CvDataRow
        {
            internal CV_VideosRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int CategoryID { get { return this.Get<int>("CategoryID"); } set { this.Set("CategoryID", value); } }
            public int SeriesID { get { return this.Get<int>("SeriesID"); } set { this.Set("SeriesID", value); } }
            public int ObjectTypeID { get { return this.Get<int>("ObjectTypeID"); } set { this.Set("ObjectTypeID", value); } }
            public string VideoTitle { get { return this.Get<string>("VideoTitle"); } set { this.Set("VideoTitle", value); } }
            public string CoverImageFile { get { return this.Get<string>("CoverImageFile"); } set { this.Set("CoverImageFile", value); } }
            public string Duration { get { return this.Get<string>("Duration"); } set { this.Set("Duration", value); } }
            public string ProdYear { get { return this.Get<string>("ProdYear"); } set { this.Set("ProdYear", value); } }
            public string Producer { get { return this.Get<string>("Producer"); } set { this.Set("Producer", value); } }
            public string Publisher { get { return this.Get<string>("Publisher"); } set { this.Set("Publisher", value); } }
            public string Distributor { get { return this.Get<string>("Distributor"); } set { this.Set("Distributor", value); } }
            public string Source { get { return this.Get<string>("Source"); } set { this.Set("Source", value); } }
            public string SourceURL { get { return this.Get<string>("SourceURL"); } set { this.Set("SourceURL", value); } }
            public string ItemCode { get { return this.Get<string>("ItemCode"); } set { this.Set("ItemCode", value); } }
            public string Description { get { return this.Get<string>("Description"); } set { this.Set("Description", value); } }
            public string GradeLevel { get { return this.Get<string>("GradeLevel"); } set { this.Set("GradeLevel", value); } }
            public string CopyrightNotice { get { return this.Get<string>("CopyrightNotice"); } set { this.Set("CopyrightNotice", value); } }
            public double LocationRef { get { return this.Get<double>("LocationRef"); } set { this.Set("LocationRef", value); } }
            public string LicenseKey { get { return this.Get<string>("LicenseKey"); } set { this.Set("LicenseKey", value); } }
            public int _Protected { get { return this.Get<int>("Protected"); } set { this.Set("Protected", value); } }
            public string ProtectedKey { get { return this.Get<string>("ProtectedKey"); } set { this.Set("ProtectedKey", value); } }
            public int Attributes { get { return this.Get<int>("Attributes"); } set { this.Set("Attributes", value); } }
            public int Exportable { get { return this.Get<int>("Exportable"); } set { this.Set("Exportable", value); } }
            public int IntendedAudienceValue { get { return this.Get<int>("IntendedAudienceValue"); } set { this.Set("IntendedAudienceValue", value); } }
            public int AudienceRatingID { get { return this.Get<int>("AudienceRatingID"); } set { this.Set("AudienceRatingID", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
            public int GlobalID { get { return this.Get<int>("GlobalID"); } set { this.Set("GlobalID", value); } }
            public int HomeID { get { return this.Get<int>("HomeID"); } set { this.Set("HomeID", value); } }
            public int HomeStatus { get { return this.Get<int>("HomeStatus"); } set { this.Set("HomeStatus", value); } }
            public string HomeURL { get { return this.Get<string>("HomeURL"); } set { this.Set("HomeURL", value); } }
            public string HomeEmbeddedLink { get { return this.Get<string>("HomeEmbeddedLink"); } set { this.Set("HomeEmbeddedLink", value); } }
            public DateTime BroadcastDateTime { get { return this.Get<DateTime>("BroadcastDateTime"); } set { this.Set("BroadcastDateTime", value); } }

            public bool IsBroadcastDateTimeNull() { return this.IsNull("BroadcastDateTime"); }

            public CV_CategoriesRow CV_CategoriesRow
            {
                get { return (CV_CategoriesRow)this.GetParentRow(this.Table.ParentRelations["CV_CategoriesCV_Videos"]); }
                set { this.SetParentRow(value, this.Table.ParentRelations["CV_CategoriesCV_Videos"]); }
            }
        }

        #endregion

        #region CV_VideoChapters

        public class CV_VideoChaptersDataTable : CvDataTable<CV_VideoChaptersRow>
        {
            public CV_VideoChaptersDataTable() : base("CV_VideoChapters")
            {
                this.Key("ID");
                foreach (string name in new[] { "VideoID", "ChapterNumber", "ChapterTime" })
                    this.Column(name, typeof(int));
                this.Column("ChapterTitle", typeof(string));
                this.Column("FileExtension", typeof(string));
                this.Column("FileSize", typeof(long));
                foreach (string name in new[] { "FileStatus", "PermissionValue", "SubtitleAvailable" })
                    this.Column(name, typeof(int));
                this.Column("Checksum", typeof(string));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }
            public DataColumn VideoIDColumn { get { return this.Columns["VideoID"]; } }

            public CV_VideoChaptersRow NewCV_VideoChaptersRow() { return (CV_VideoChaptersRow)this.NewRow(); }
            public void AddCV_VideoChaptersRow(CV_VideoChaptersRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_VideoChaptersRow(builder); }
        }

        public class CV_VideoChaptersRow : CvDataRow
        {
            internal CV_VideoChaptersRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int VideoID { get { return this.Get<int>("VideoID"); } set { this.Set("VideoID", value); } }
            public int ChapterNumber { get { return this.Get<int>("ChapterNumber"); } set { this.Set("ChapterNumber", value); } }
            public int ChapterTime { get { return this.Get<int>("ChapterTime"); } set { this.Set("ChapterTime", value); } }
            public string ChapterTitle { get { return this.Get<string>("ChapterTitle"); } set { this.Set("ChapterTitle", value); } }
            public string FileExtension { get { return this.Get<string>("FileExtension"); } set { this.Set("FileExtension", value); } }
            public long FileSize { get { return this.Get<long>("FileSize"); } set { this.Set("FileSize", value); } }
            public int FileStatus { get { return this.Get<int>("FileStatus"); } set { this.Set("FileStatus", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
            public int SubtitleAvailable { get { return this.Get<int>("SubtitleAvailable"); } set { this.Set("SubtitleAvailable", value); } }
            public string Checksum { get { return this.Get<string>("Checksum"); } set { this.Set("Checksum", value); } }

            public CV_VideosRow CV_VideosRow
            {
                get { return (CV_VideosRow)this.GetParentRow(this.Table.ParentRelations["CV_VideosCV_VideoChapters"]); }
                set { this.SetParentRow(value, this.Table.ParentRelations["CV_VideosCV_VideoChapters"]); }
            }
        }

        #endregion

        #region CV_AudioChapters

        public class CV_AudioChaptersDataTable : CvDataTable<CV_AudioChaptersRow>
        {
            public CV_AudioChaptersDataTable() : base("CV_AudioChapters")
            {
                this.Key("ID");
                foreach (string name in new[] { "AudioID", "ChapterNumber", "ChapterTime" })
                    this.Column(name, typeof(int));
                this.Column("ChapterTitle", typeof(string));
                this.Column("FileExtension", typeof(string));
                this.Column("FileSize", typeof(long));
                this.Column("FileStatus", typeof(int));
                this.Column("PermissionValue", typeof(int));
                this.Column("Checksum", typeof(string));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }
            public DataColumn AudioIDColumn { get { return this.Columns["AudioID"]; } }

            public CV_AudioChaptersRow NewCV_AudioChaptersRow() { return (CV_AudioChaptersRow)this.NewRow(); }
            public void AddCV_AudioChaptersRow(CV_AudioChaptersRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_AudioChaptersRow(builder); }
        }

        public class CV_AudioChaptersRow : CvDataRow
        {
            internal CV_AudioChaptersRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int AudioID { get { return this.Get<int>("AudioID"); } set { this.Set("AudioID", value); } }
            public int ChapterNumber { get { return this.Get<int>("ChapterNumber"); } set { this.Set("ChapterNumber", value); } }
            public int ChapterTime { get { return this.Get<int>("ChapterTime"); } set { this.Set("ChapterTime", value); } }
            public string ChapterTitle { get { return this.Get<string>("ChapterTitle"); } set { this.Set("ChapterTitle", value); } }
            public string FileExtension { get { return this.Get<string>("FileExtension"); } set { this.Set("FileExtension", value); } }
            public long FileSize { get { return this.Get<long>("FileSize"); } set { this.Set("FileSize", value); } }
            public int FileStatus { get { return this.Get<int>("FileStatus"); } set { this.Set("FileStatus", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
            public string Checksum { get { return this.Get<string>("Checksum"); } set { this.Set("Checksum", value); } }
        }

        #endregion

        #region CV_ImageFiles

        public class CV_ImageFilesDataTable : CvDataTable<CV_ImageFilesRow>
        {
            public CV_ImageFilesDataTable() : base("CV_ImageFiles")
            {
                this.Key("ID");
                this.Column("ImageID", typeof(int));
                this.Column("ImageNumber", typeof(int));
                this.Column("ImageTitle", typeof(string));
                this.Column("FileExtension", typeof(string));
                this.Column("FileSize", typeof(long));
                this.Column("Checksum", typeof(string));
                this.Column("PermissionValue", typeof(int));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }
            public DataColumn ImageIDColumn { get { return this.Columns["ImageID"]; } }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_ImageFilesRow(builder); }
        }

        public class CV_ImageFilesRow : CvDataRow
        {
            internal CV_ImageFilesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int ImageID { get { return this.Get<int>("ImageID"); } set { this.Set("ImageID", value); } }
            public int ImageNumber { get { return this.Get<int>("ImageNumber"); } set { this.Set("ImageNumber", value); } }
            public string ImageTitle { get { return this.Get<string>("ImageTitle"); } set { this.Set("ImageTitle", value); } }
            public string FileExtension { get { return this.Get<string>("FileExtension"); } set { this.Set("FileExtension", value); } }
            public long FileSize { get { return this.Get<long>("FileSize"); } set { this.Set("FileSize", value); } }
            public string Checksum { get { return this.Get<string>("Checksum"); } set { this.Set("Checksum", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
        }

        #endregion

        #region CV_Resources

        public class CV_ResourcesDataTable : CvDataTable<CV_ResourcesRow>
        {
            public CV_ResourcesDataTable() : base("CV_Resources")
            {
                this.Key("ID");
                this.Column("VideoID", typeof(int));
                this.Column("ResourceOrder", typeof(int));
                this.Column("ResourceTitle", typeof(string));
                this.Column("Filename", typeof(string));
                this.Column("FileSize", typeof(long));
                this.Column("Checksum", typeof(string));
                this.Column("PermissionValue", typeof(int));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }
            public DataColumn VideoIDColumn { get { return this.Columns["VideoID"]; } }

            public CV_ResourcesRow NewCV_ResourcesRow() { return (CV_ResourcesRow)this.NewRow(); }
            public void AddCV_ResourcesRow(CV_ResourcesRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_ResourcesRow(builder); }
        }

        /// <summary>
        /// Filename holds the file's extension (the file itself is Resources\ID + Filename).
        /// </summary>
        public class CV_ResourcesRow : CvDataRow
        {
            internal CV_ResourcesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int VideoID { get { return this.Get<int>("VideoID"); } set { this.Set("VideoID", value); } }
            public int ResourceOrder { get { return this.Get<int>("ResourceOrder"); } set { this.Set("ResourceOrder", value); } }
            public string ResourceTitle { get { return this.Get<string>("ResourceTitle"); } set { this.Set("ResourceTitle", value); } }
            public string Filename { get { return this.Get<string>("Filename"); } set { this.Set("Filename", value); } }
            public long FileSize { get { return this.Get<long>("FileSize"); } set { this.Set("FileSize", value); } }
            public string Checksum { get { return this.Get<string>("Checksum"); } set { this.Set("Checksum", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
        }

        #endregion

        #region CV_LearningObjectFiles

        public class CV_LearningObjectFilesDataTable : CvDataTable<CV_LearningObjectFilesRow>
        {
            public CV_LearningObjectFilesDataTable() : base("CV_LearningObjectFiles")
            {
                this.Key("ID");
                this.Column("LearningObjectID", typeof(int));
                this.Column("FileExtension", typeof(string));
                this.Column("FileSize", typeof(long));
                this.Column("PermissionValue", typeof(int));
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_LearningObjectFilesRow(builder); }
        }

        public class CV_LearningObjectFilesRow : CvDataRow
        {
            internal CV_LearningObjectFilesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int LearningObjectID { get { return this.Get<int>("LearningObjectID"); } set { this.Set("LearningObjectID", value); } }
            public string FileExtension { get { return this.Get<string>("FileExtension"); } set { this.Set("FileExtension", value); } }
            public long FileSize { get { return this.Get<long>("FileSize"); } set { this.Set("FileSize", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
        }

        #endregion

        #region CV_PodcastEpisodes

        public class CV_PodcastEpisodesDataTable : CvDataTable<CV_PodcastEpisodesRow>
        {
            public CV_PodcastEpisodesDataTable() : base("CV_PodcastEpisodes")
            {
                this.Key("ID");
                this.Column("VideoID", typeof(int));
                foreach (string name in new[] { "Title", "Description", "SourceURL", "PublishDate" })
                    this.Column(name, typeof(string));
                foreach (string name in new[] { "Enabled", "Status", "PermissionValue" })
                    this.Column(name, typeof(int));
            }

            public CV_PodcastEpisodesRow NewCV_PodcastEpisodesRow() { return (CV_PodcastEpisodesRow)this.NewRow(); }
            public void AddCV_PodcastEpisodesRow(CV_PodcastEpisodesRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_PodcastEpisodesRow(builder); }
        }

        public class CV_PodcastEpisodesRow : CvDataRow
        {
            internal CV_PodcastEpisodesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int VideoID { get { return this.Get<int>("VideoID"); } set { this.Set("VideoID", value); } }
            public string Title { get { return this.Get<string>("Title"); } set { this.Set("Title", value); } }
            public string Description { get { return this.Get<string>("Description"); } set { this.Set("Description", value); } }
            public string SourceURL { get { return this.Get<string>("SourceURL"); } set { this.Set("SourceURL", value); } }
            public string PublishDate { get { return this.Get<string>("PublishDate"); } set { this.Set("PublishDate", value); } }
            public int Enabled { get { return this.Get<int>("Enabled"); } set { this.Set("Enabled", value); } }
            public int Status { get { return this.Get<int>("Status"); } set { this.Set("Status", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
        }

        #endregion

        #region CV_Categories

        public class CV_CategoriesDataTable : CvDataTable<CV_CategoriesRow>
        {
            public CV_CategoriesDataTable() : base("CV_Categories")
            {
                this.Key("ID");
                this.Column("ParentID", typeof(int));
                this.Column("CategoryTitle", typeof(string));
                this.Column("HomeStatus", typeof(int));
                this.Column("PermissionValue", typeof(int));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }

            public CV_CategoriesRow NewCV_CategoriesRow() { return (CV_CategoriesRow)this.NewRow(); }
            public void AddCV_CategoriesRow(CV_CategoriesRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_CategoriesRow(builder); }
        }

        public class CV_CategoriesRow : CvDataRow
        {
            internal CV_CategoriesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public int ParentID { get { return this.Get<int>("ParentID"); } set { this.Set("ParentID", value); } }
            public string CategoryTitle { get { return this.Get<string>("CategoryTitle"); } set { this.Set("CategoryTitle", value); } }
            public int HomeStatus { get { return this.Get<int>("HomeStatus"); } set { this.Set("HomeStatus", value); } }
            public int PermissionValue { get { return this.Get<int>("PermissionValue"); } set { this.Set("PermissionValue", value); } }
        }

        #endregion

        #region CV_Series, CV_Tags, CV_TagMaps, CV_Lessons

        public class CV_SeriesDataTable : CvDataTable<CV_SeriesRow>
        {
            public CV_SeriesDataTable() : base("CV_Series")
            {
                this.Key("ID");
                this.Column("SeriesTitle", typeof(string));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }

            public CV_SeriesRow NewCV_SeriesRow() { return (CV_SeriesRow)this.NewRow(); }
            public void AddCV_SeriesRow(CV_SeriesRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_SeriesRow(builder); }
        }

        public class CV_SeriesRow : CvDataRow
        {
            internal CV_SeriesRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public string SeriesTitle { get { return this.Get<string>("SeriesTitle"); } set { this.Set("SeriesTitle", value); } }
        }

        public class CV_TagsDataTable : CvDataTable<CV_TagsRow>
        {
            public CV_TagsDataTable() : base("CV_Tags")
            {
                this.Key("ID");
                this.Column("TagTitle", typeof(string));
            }

            public DataColumn IDColumn { get { return this.Columns["ID"]; } }

            public CV_TagsRow NewCV_TagsRow() { return (CV_TagsRow)this.NewRow(); }
            public void AddCV_TagsRow(CV_TagsRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_TagsRow(builder); }
        }

        public class CV_TagsRow : CvDataRow
        {
            internal CV_TagsRow(DataRowBuilder builder) : base(builder) { }

            public int ID { get { return this.Get<int>("ID"); } set { this.Set("ID", value); } }
            public string TagTitle { get { return this.Get<string>("TagTitle"); } set { this.Set("TagTitle", value); } }
        }

        public class CV_TagMapsDataTable : CvDataTable<CV_TagMapsRow>
        {
            public CV_TagMapsDataTable() : base("CV_TagMaps")
            {
                this.Column("VideoID", typeof(int));
                this.Column("TagID", typeof(int));
            }

            public DataColumn VideoIDColumn { get { return this.Columns["VideoID"]; } }
            public DataColumn TagIDColumn { get { return this.Columns["TagID"]; } }

            public CV_TagMapsRow NewCV_TagMapsRow() { return (CV_TagMapsRow)this.NewRow(); }
            public void AddCV_TagMapsRow(CV_TagMapsRow row) { this.Rows.Add(row); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_TagMapsRow(builder); }
        }

        public class CV_TagMapsRow : CvDataRow
        {
            internal CV_TagMapsRow(DataRowBuilder builder) : base(builder) { }

            public int VideoID { get { return this.Get<int>("VideoID"); } set { this.Set("VideoID", value); } }
            public int TagID { get { return this.Get<int>("TagID"); } set { this.Set("TagID", value); } }
        }

        public class CV_LessonsDataTable : CvDataTable<CV_LessonsRow>
        {
            public CV_LessonsDataTable() : base("CV_Lessons")
            {
                this.Key("LessonID");
                this.Column("Name", typeof(string));
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CV_LessonsRow(builder); }
        }

        public class CV_LessonsRow : CvDataRow
        {
            internal CV_LessonsRow(DataRowBuilder builder) : base(builder) { }

            public int LessonID { get { return this.Get<int>("LessonID"); } set { this.Set("LessonID", value); } }
            public string Name { get { return this.Get<string>("Name"); } set { this.Set("Name", value); } }
        }

        #endregion
    }
}
