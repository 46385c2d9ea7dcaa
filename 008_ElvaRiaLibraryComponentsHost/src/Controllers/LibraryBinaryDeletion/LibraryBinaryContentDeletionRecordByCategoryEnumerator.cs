using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.OleDb;
using ElvaRia.Library.Components.Host.Controllers.LibraryRecordEnumerator;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    /// <summary>
    /// The binary-deletion enumerator: first the record ids queued in the controller's IEnumerationManager,
    /// then, when an "enumerate all" token was queued, the by-category walk limited to records with a chapter
    /// ready to delete (FileStatus bit 1 set, bit 16 clear, as the descending deletion enumerator selects).
    /// </summary>
    internal class LibraryBinaryContentDeletionRecordByCategoryEnumerator : LibraryRecordByCategoryEnumerator, ILibraryRecordEnumerator, IEnumerator<Int32>, IEnumerator
    {
        private Int32 currentRecordId = -1;
        private Boolean enumerateAllRecords;

        public LibraryBinaryContentDeletionRecordByCategoryEnumerator(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        Int32 IEnumerator<Int32>.Current
        {
            get { return this.currentRecordId; }
        }

        Object IEnumerator.Current
        {
            get { return this.currentRecordId; }
        }

        Boolean IEnumerator.MoveNext()
        {
            IEnumerationManager enumerationManager = this.GetService<IEnumerationManager>();
            if (enumerationManager.PopEnumerateAllToken())
                this.enumerateAllRecords = true;

            List<Int32> queued = enumerationManager.Pop(1);
            if (queued != null && queued.Count > 0)
                this.currentRecordId = queued[0];
            else if (this.enumerateAllRecords && this.MoveToNextRecordId())
                this.currentRecordId = this.GetCurrentRecordId();
            else
                this.currentRecordId = -1;

            return this.currentRecordId > 0;
        }

        void IEnumerator.Reset()
        {
            this.enumerateAllRecords = false;
            this.currentRecordId = -1;
            this.ResetEnumeration();
        }

        protected override List<Int32> GetLibraryRecordIds(String databaseFilePath, Int32 categoryId)
        {
            var recordIds = new List<Int32>();
            using (var database = new Database() { IsReadOnly = true, DataSource = databaseFilePath })
            {
                OleDbConnection connection = database.DataConnection;
                try
                {
                    connection.Open();
                    using (var command = new OleDbCommand(
                        "SELECT DISTINCT b.ID, b.VideoTitle FROM CV_Categories a, CV_Videos b, CV_VideoChapters c " +
                        "WHERE a.ID=? AND a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID=1 " +
                        "AND (c.FileStatus \\ 1) MOD 2=1 AND (c.FileStatus \\ 16) MOD 2=0 " +
                        "ORDER BY b.VideoTitle, b.ID;", connection))
                    {
                        command.Parameters.AddWithValue("categoryId", categoryId);
                        using (OleDbDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                Int32 id = reader.GetValue<Int32>(0);
                                if (id > 0)
                                    recordIds.Add(id);
                            }
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }
            }
            return recordIds;
        }
    }
}
