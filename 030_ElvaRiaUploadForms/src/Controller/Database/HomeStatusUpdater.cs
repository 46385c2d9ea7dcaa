using System;
using System.Data.OleDb;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller.Database
{
    /// <summary>
    /// Sets or clears one bit of a record's CV_Videos.HomeStatus in the library database
    /// (CvState.DatabaseFilePath), leaving the other bits as they are.
    /// </summary>
    class HomeStatusUpdater : IDisposable
    {
        private readonly string databaseFilePath;
        private bool disposed;

        public HomeStatusUpdater() : this(CvState.DatabaseFilePath)
        {
        }

        public HomeStatusUpdater(string databaseFilePath)
        {
            this.databaseFilePath = databaseFilePath;
        }

        /// <summary>
        /// The status with the bit set or cleared: 5 with Uploaded (4) cleared gives 1.
        /// </summary>
        internal static int ApplyStatus(int homeStatus, bool set, CvDbConstants.HomeStatus status)
        {
            return set ? (homeStatus | (int)status) : (homeStatus & ~(int)status);
        }

        /// <summary>
        /// False when the record does not exist (or its status is already as asked for and so
        /// nothing is written, which counts as done: true).
        /// </summary>
        public bool UpdateHomeStatus(int recordId, bool set, CvDbConstants.HomeStatus status)
        {
            if (recordId <= 0)
                return false;
            using (var db = new ElvaRiaPackageUtil.Database(this.databaseFilePath))
            {
                OleDbConnection conn = db.DataConnection;
                try
                {
                    conn.Open();
                    object current;
                    using (var select = new OleDbCommand("SELECT HomeStatus FROM CV_Videos WHERE ID = ?", conn))
                    {
                        select.Parameters.AddWithValue("@id", recordId);
                        current = select.ExecuteScalar();
                    }
                    if (current == null)
                        return false;
                    int homeStatus = current is DBNull ? 0 : Convert.ToInt32(current);
                    int newStatus = ApplyStatus(homeStatus, set, status);
                    if (newStatus == homeStatus)
                        return true;
                    using (var update = new OleDbCommand("UPDATE CV_Videos SET HomeStatus = ? WHERE ID = ?", conn))
                    {
                        update.Parameters.AddWithValue("@status", newStatus);
                        update.Parameters.AddWithValue("@id", recordId);
                        return update.ExecuteNonQuery() > 0;
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        public void Dispose()
        {
            this.disposed = true;
        }
    }
}
