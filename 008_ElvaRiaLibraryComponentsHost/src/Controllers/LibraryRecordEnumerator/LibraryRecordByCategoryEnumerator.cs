/*
 * Enumerates video record IDs from an OLE DB library database, grouped by category. On the first
 * MoveNext it loads every category with a positive ID and orders them depth first, so each
 * category's descendants come before it. It then walks that list and, for each category, loads the
 * IDs of its videos of object type 1, passing over categories that have none. Current, MoveNext
 * and Reset each take itemAccessToken around their work on the shared positions and lists.
 * DatabaseFilePath must be set before the first MoveNext, because every query opens that file
 * read-only.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;

using System.Data;
using System.Data.OleDb;

using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryRecordEnumerator
{
    internal class LibraryRecordByCategoryEnumerator : IServiceProvider, ILibraryRecordEnumerator, System.Collections.Generic.IEnumerator<Int32>, IDisposable, System.Collections.IEnumerator
    {
        #region Classes

        /// <summary>
        /// One row of CV_Categories; a ParentId of 0 marks a top-level category, since
        /// SortCategories starts its walk from 0.
        /// </summary>
        private class Category
        {
            public Int32 Id { get; set; }
            public Int32 ParentId { get; set; }
            public String Title { get; set; }
        }

        #endregion Classes

        #region Members

        private bool disposed;
        private ServiceContainer services;

        private String databaseFilePath;
        /// <summary>
        /// Guard token that Current, MoveNext and Reset pass to ThreadSafeAccessor.
        /// </summary>
        private Int32 itemAccessToken;

        /// <summary>
        /// A value of -1 means the category list has not been loaded; MoveToNextRecordId loads it
        /// whenever it sees a negative value.
        /// </summary>
        private Int32 currentCategoryIdIndex;
        private List<Int32> currentCategoryIds;
        /// <summary>
        /// Position inside currentRecordIds; -1 before the first record, which makes
        /// GetCurrentRecordId return -1.
        /// </summary>
        private Int32 currentRecordIdIndex;
        private List<Int32> currentRecordIds;

        #endregion Members

        #region IServiceProvider members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // Dispose the nested services.
                    ((IDisposable)services).Dispose();
                }
                catch
                { }

                disposed = true;
            }
        }

        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Returns -1 when not positioned on a record, for example before the first MoveNext.
        /// </summary>
        Int32 System.Collections.Generic.IEnumerator<Int32>.Current
        {
            get
            {
                ThreadSafeAccessor.AcquireAccess(ref this.itemAccessToken);
                try
                {
                    return GetCurrentRecordId();
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.itemAccessToken);
                }
            }
        }

        Object System.Collections.IEnumerator.Current
        {
            get
            {
                ThreadSafeAccessor.AcquireAccess(ref this.itemAccessToken);
                try
                {
                    return GetCurrentRecordId();
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.itemAccessToken);
                }
            }
        }

        Boolean System.Collections.IEnumerator.MoveNext()
        {
            ThreadSafeAccessor.AcquireAccess(ref this.itemAccessToken);
            try
            {
                return MoveToNextRecordId();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.itemAccessToken);
            }
        }

        void System.Collections.IEnumerator.Reset()
        {
            ThreadSafeAccessor.AcquireAccess(ref this.itemAccessToken);
            try
            {
                ResetEnumeration();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.itemAccessToken);
            }
        }

        #endregion IServiceProvider members

        #region Properties

        public String DatabaseFilePath
        {
            get { return this.databaseFilePath; }
            // The raw value is compared with the stored full path, so setting the same relative
            // path again still recomputes GetFullPath, which resolves it against the current
            // working directory.
            set
            {
                if (String.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("database file path cannot be empty.");
                }

                if (this.databaseFilePath != value)
                {
                    this.databaseFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }

        #endregion Properties

        #region Constructor/Destructor

        public LibraryRecordByCategoryEnumerator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.itemAccessToken = 0;
            this.currentCategoryIdIndex = -1;
            this.currentCategoryIds = new List<Int32>();
            this.currentRecordIdIndex = -1;
            this.currentRecordIds = new List<Int32>();
        }

        ~LibraryRecordByCategoryEnumerator()
        {
            Dispose(false);
        }

        #endregion Constructor/Destructor

        #region Methods/Functions

        /// <summary>
        /// Produces a post-order walk: for each child of parentId, ordered by Title and then by Id,
        /// all its descendants are yielded first and the child last. With 1 ("B", parent 0), 2
        /// ("A", parent 0) and 3 ("C", parent 2), the result is 3, 2, 1. Categories that cannot be
        /// reached from 0 through ParentId links are never yielded.
        /// </summary>
        private IEnumerable<Int32> SortCategories(List<Category> categories, Int32 parentId)
        {
            IEnumerable<Category> children = from c in categories where c.ParentId == parentId select c;
            // The second orderby re-sorts by Title. Because LINQ ordering is stable, categories
            // with equal titles stay in Id order.
            IEnumerable<Category> nearbyChilren = from c in children
                                                  orderby c.Id ascending
                                                  orderby c.Title ascending
                                                  select c;

            foreach (Category child in nearbyChilren)
            {
                Int32 childId = child.Id;

                // Enumerates its children.
                IEnumerable<Int32> grandChildren = SortCategories(categories, childId);
                foreach (Int32 grandChildId in grandChildren)
                {
                    yield return grandChildId;
                }

                // After enumerating child's children, then enumerates child.
                yield return childId;
            }
        }

        private List<Int32> GetLibraryCategoryIds(String databaseFilePath)
        {
            List<Category> categories = new List<Category>();
            using (Database database = new Database() { IsReadOnly = true, DataSource = databaseFilePath })
            {
                OleDbConnection cn1 = database.DataConnection;
                try
                {
                    String cmd1Text = "SELECT a.ID, a.ParentID, a.CategoryTitle FROM CV_Categories a;";

                    cn1.Open();
                    using (OleDbCommand cmd1 = new OleDbCommand(cmd1Text, cn1))
                    {
                        using (OleDbDataReader dr1 = cmd1.ExecuteReader())
                        {
                            while (dr1.Read())
                            {
                                Int32 categoryId = dr1.GetValue<Int32>(0);
                                // Rows with a zero or negative ID are not added, so they are
                                // neither listed nor used as parents in the walk.
                                if (categoryId <= 0)
                                {
                                    continue;
                                }

                                Int32 parentId = dr1.GetValue<Int32>(1);

                                String categoryTitle = dr1.GetValue<String>(2);

                                Category category = new Category();
                                category.Id = categoryId;
                                category.ParentId = parentId;
                                category.Title = categoryTitle;
                                categories.Add(category);
                            }
                        }
                    }
                }
                finally
                {
                    // Closes the connection even when the query throws, before the using block
                    // disposes the Database.
                    if (cn1 != null)
                    {
                        cn1.Close();
                    }
                }
            }

            return SortCategories(categories, 0).ToList<Int32>();
        }

        /// <summary>
        /// Returns the positive IDs of videos with ObjectTypeID 1 in the given category, ordered by
        /// title and then ID; an empty list means the category contributes nothing to the
        /// enumeration.
        /// </summary>
        protected virtual List<Int32> GetLibraryRecordIds(String databaseFilePath, Int32 categoryId)
        {
            List<Int32> recordIds = new List<Int32>();

            using (Database database = new Database() { IsReadOnly = true, DataSource = databaseFilePath })
            {
                OleDbConnection cn1 = database.DataConnection;
                try
                {
                    String cmd1Text = String.Format("SELECT b.ID FROM CV_Categories a, CV_Videos b WHERE a.ID={0} AND a.ID=b.CategoryID AND b.ObjectTypeID=1  ORDER BY b.VideoTitle, b.ID;",
                        categoryId);

                    cn1.Open();
                    using (OleDbCommand cmd1 = new OleDbCommand(cmd1Text, cn1))
                    {
                        using (OleDbDataReader dr1 = cmd1.ExecuteReader())
                        {
                            while (dr1.Read())
                            {
                                Int32 videoId = dr1.GetValue<Int32>(0);
                                if (videoId > 0)
                                {
                                    recordIds.Add(videoId);
                                }
                            }
                        }
                    }
                }
                finally
                {
                    if (cn1 != null)
                    {
                        cn1.Close();
                    }
                }
            }

            return recordIds;
        }

        protected Int32 GetCurrentRecordId()
        {
            Int32 currentcIndex = this.currentRecordIdIndex;
            List<Int32> currentIds = this.currentRecordIds;
            if (currentcIndex < 0 || currentcIndex >= currentIds.Count)
            {
                return -1;
            }

            return currentIds[currentcIndex];
        }

        /// <summary>
        /// Advances within the current record list when it can. Otherwise it moves to the next
        /// category and loads that category's records, repeating until one yields records or the
        /// categories run out. Example: with records [10, 11] at index 1, the next call finds no
        /// further record, loads the next non-empty category and returns true, positioned at its
        /// first ID.
        /// </summary>
        protected Boolean MoveToNextRecordId()
        {
            String databaseFilePath = this.databaseFilePath;
            List<Int32> recordIds = null;
            do
            {
                Int32 currentRecordIdIndex = this.currentRecordIdIndex;
                if (currentRecordIdIndex < (this.currentRecordIds.Count - 1))
                {
                    this.currentRecordIdIndex = currentRecordIdIndex + 1;

                    return true;
                }

                if (this.currentCategoryIdIndex < 0)
                {
                    // When the load leaves the list empty, false is returned with the index still
                    // -1, so a later call queries the categories again.
                    ActionExtension.TryToDo(() => this.currentCategoryIds = GetLibraryCategoryIds(databaseFilePath));
                    if (this.currentCategoryIds.Count <= 0)
                    {
                        return false;
                    }

                    // Kept at -1 so the increment below lands on the first category, index 0.
                    this.currentCategoryIdIndex = -1;
                }
                else if (this.currentCategoryIdIndex >= (this.currentCategoryIds.Count - 1))
                {
                    return false;
                }

                this.currentCategoryIdIndex = this.currentCategoryIdIndex + 1;
                Int32 categoryId = this.currentCategoryIds[currentCategoryIdIndex];
                recordIds = null;
                // If the load leaves recordIds null or empty, the loop condition sends control
                // back to try the next category.
                ActionExtension.TryToDo(() => recordIds = GetLibraryRecordIds(databaseFilePath, categoryId));
            }
            while (recordIds == null || recordIds.Count <= 0);

            // Replacing the list and setting the index to 0 positions Current on this category's
            // first record.
            this.currentRecordIds = recordIds;
            this.currentRecordIdIndex = 0;

            return true;
        }

        /// <summary>
        /// Restores the state the constructor sets, so the next MoveNext reloads the categories
        /// from the database.
        /// </summary>
        protected void ResetEnumeration()
        {
            this.currentCategoryIdIndex = -1;
            this.currentCategoryIds = new List<Int32>();
            this.currentRecordIdIndex = -1;
            this.currentRecordIds = new List<Int32>();
        }

        #endregion Methods/Functions
    }
}
