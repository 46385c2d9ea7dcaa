using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data.OleDb;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryRecordEnumerator
{
    /// <summary>
    /// Yields video record ids newest first, a page of RecordIdBufferSize at a time. Each page skips the
    /// id range already yielded (from the lowest to the highest), so records added meanwhile come first
    /// and the enumeration ends when a page comes back empty.
    /// </summary>
    internal class LibraryRecordDescendingEnumerator : IServiceProvider, ILibraryRecordEnumerator, IDisposable
    {
        private bool disposed;
        private ServiceContainer services;
        private List<Int32> recordIds = new List<Int32>();
        private Int32 recordIdIndex = -1;
        private Int32 yieldedIdUpper;
        private Int32 yieldedIdLower;

        public String DatabaseFilePath { get; set; }

        public Guid EnumeratorId { get; set; }

        public Int32 RecordIdBufferSize { get; set; }

        public LibraryRecordDescendingEnumerator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.RecordIdBufferSize = 100;
        }

        public void Dispose()
        {
            if (!disposed)
            {
                try { services.Dispose(); } catch { }
                disposed = true;
            }
        }

        Object IServiceProvider.GetService(Type serviceType)
        {
            return services != null ? services.GetService(serviceType) : null;
        }

        /// <summary>-1 before the first MoveNext and after the end.</summary>
        public Int32 Current
        {
            get { return recordIdIndex >= 0 && recordIdIndex < recordIds.Count ? recordIds[recordIdIndex] : -1; }
        }

        Object IEnumerator.Current
        {
            get { return Current; }
        }

        public Boolean MoveNext()
        {
            if (recordIdIndex + 1 >= recordIds.Count)
            {
                List<Int32> page = null;
                ActionExtension.TryToDo(() => page = GetLibraryRecords(DatabaseFilePath, yieldedIdUpper, yieldedIdLower, RecordIdBufferSize));
                if (page == null || page.Count <= 0)
                {
                    recordIdIndex = recordIds.Count;
                    return false;
                }
                recordIds = page;
                recordIdIndex = -1;
            }

            recordIdIndex++;
            Int32 id = recordIds[recordIdIndex];
            yieldedIdUpper = Math.Max(yieldedIdUpper, id);
            yieldedIdLower = yieldedIdLower <= 0 ? id : Math.Min(yieldedIdLower, id);
            return true;
        }

        public void Reset()
        {
            recordIds = new List<Int32>();
            recordIdIndex = -1;
            yieldedIdUpper = 0;
            yieldedIdLower = 0;
        }

        /// <summary>
        /// Up to maxRecordNumber video record ids in descending order, outside skippingIdLower..skippingIdUpper
        /// when both are positive.
        /// </summary>
        protected virtual List<Int32> GetLibraryRecords(String databaseFilePath, Int32 skippingIdUpper, Int32 skippingIdLower, Int32 maxRecordNumber)
        {
            var result = new List<Int32>();
            bool skipping = skippingIdUpper > 0 && skippingIdLower > 0;
            using (var database = new Database() { IsReadOnly = true, DataSource = databaseFilePath })
            {
                OleDbConnection connection = database.DataConnection;
                try
                {
                    connection.Open();
                    using (var command = new OleDbCommand("SELECT b.ID FROM CV_Videos b WHERE b.ObjectTypeID=1" +
                        (skipping ? " AND (b.ID>? OR b.ID<?)" : "") + " ORDER BY b.ID DESC;", connection))
                    {
                        if (skipping)
                        {
                            command.Parameters.AddWithValue("upper", skippingIdUpper);
                            command.Parameters.AddWithValue("lower", skippingIdLower);
                        }
                        using (OleDbDataReader reader = command.ExecuteReader())
                        {
                            while (result.Count < maxRecordNumber && reader.Read())
                            {
                                Int32 id = reader.GetValue<Int32>(0);
                                if (id > 0)
                                    result.Add(id);
                            }
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }
            }
            return result;
        }
    }
}
