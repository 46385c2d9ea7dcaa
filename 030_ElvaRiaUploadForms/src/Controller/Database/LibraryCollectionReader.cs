using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller.Database
{
    /// <summary>
    /// Reads the library's records and categories (CV_Videos, CV_Categories) for the sync
    /// controllers: the records synchronised with ElvaRia Online (HomeStatus bit 1), the category
    /// of each record, the category tree and the record list with its licence reference. The
    /// tables are read from the library database (DataSource) once, on first use, or taken from a
    /// set already loaded.
    /// </summary>
    class LibraryCollectionReader : IDisposable
    {
        private ElvaRiaVideo data;
        private readonly bool ownsData;

        public LibraryCollectionReader() : this(CvState.DatabaseFilePath)
        {
        }

        public LibraryCollectionReader(string dataSource)
        {
            this.DataSource = dataSource;
            this.ownsData = true;
        }

        /// <summary>
        /// Uses a library set that is already loaded (it stays the caller's).
        /// </summary>
        public LibraryCollectionReader(ElvaRiaVideo data)
        {
            this.data = data;
            this.ownsData = false;
        }

        /// <summary>
        /// The library database file the tables come from.
        /// </summary>
        public string DataSource { get; private set; }

        private ElvaRiaVideo Data
        {
            get
            {
                if (this.data == null)
                {
                    var ds = new ElvaRiaVideo { EnforceConstraints = false };
                    using (var db = new ElvaRiaPackageUtil.Database(this.DataSource) { IsReadOnly = true })
                    {
                        DataSet set = ds;
                        db.Fill(ref set, ds.CV_Videos.TableName, "SELECT * FROM CV_Videos");
                        db.Fill(ref set, ds.CV_Categories.TableName, "SELECT * FROM CV_Categories");
                    }
                    this.data = ds;
                }
                return this.data;
            }
        }

        /// <summary>
        /// Ids of the records synchronised with ElvaRia Online (HomeStatus bit 1), in id order.
        /// </summary>
        public List<int> GetSyncVideoList()
        {
            return this.Data.CV_Videos.Where(r => (r.HomeStatus & (int)CvDbConstants.HomeStatus.StatusOnline) != 0)
                .Select(r => r.ID).OrderBy(id => id).ToList();
        }

        /// <summary>
        /// Record id to category id, for every record.
        /// </summary>
        public Dictionary<int, int> GetVideoCategoryList()
        {
            return this.Data.CV_Videos.ToDictionary(r => r.ID, r => r.CategoryID);
        }

        /// <summary>
        /// Every category by id, each linked to its parent and children.
        /// </summary>
        public Dictionary<int, T> GetLibraryCategoryList<T>() where T : CvCategory, new()
        {
            var categories = this.Data.CV_Categories.ToDictionary(r => r.ID, r => new T
            {
                ID = r.ID,
                Title = r.CategoryTitle,
                HomeStatus = r.HomeStatus,
                PermissionValue = r.PermissionValue
            });
            foreach (var row in this.Data.CV_Categories)
            {
                T parent;
                if (row.ParentID != row.ID && categories.TryGetValue(row.ParentID, out parent))
                {
                    categories[row.ID].Parent = parent;
                    parent.Children.Add(categories[row.ID]);
                }
            }
            return categories;
        }

        /// <summary>
        /// The records with their title, HomeStatus and licence reference, in id order; with
        /// licensedOnly, only those whose reference carries ElvaRia's licence (VideoInfo.Licensed).
        /// </summary>
        public List<VideoInfo> GetVideoList(bool licensedOnly)
        {
            return this.Data.CV_Videos.Select(r => new VideoInfo
            {
                ID = r.ID,
                Title = r.VideoTitle,
                HomeStatus = r.HomeStatus,
                LocationRef = (long)r.LocationRef
            }).Where(v => !licensedOnly || v.Licensed).OrderBy(v => v.ID).ToList();
        }

        public void Dispose()
        {
            if (this.ownsData && this.data != null)
                this.data.Dispose();
            this.data = null;
        }
    }
}
