using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Linq;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The disposable base of the library's database connections.
    /// </summary>
    public class CvConnection : IDisposable
    {
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }

    /// <summary>
    /// The library database (CVDB.mdb) over Jet. Every call opens the connection, runs and closes
    /// it again in a finally block; DataConnection is handed out closed, for callers that open and
    /// close it themselves. Without a DataSource the library's own database (CvNetEx) is used.
    /// </summary>
    public class Database : CvConnection
    {
        private string dataSource;
        private bool isReadOnly;
        private OleDbConnection connection;
        private string primaryKey = "ID";

        public Database()
        {
        }

        public Database(string databaseFilePath)
        {
            this.dataSource = databaseFilePath;
        }

        public string DataSource
        {
            get
            {
                if (string.IsNullOrEmpty(this.dataSource))
                {
                    using (CvNetEx net = new CvNetEx())
                    {
                        this.dataSource = net.GetLibraryServerDatabasePath();
                    }
                }
                return this.dataSource;
            }
            set
            {
                this.dataSource = value;
                this.ResetConnection();
            }
        }

        public bool IsReadOnly
        {
            get { return this.isReadOnly; }
            set
            {
                this.isReadOnly = value;
                this.ResetConnection();
            }
        }

        /// <summary>
        /// The key column that Update fills with the identity of an inserted row.
        /// </summary>
        public string PrimaryKey
        {
            set { this.primaryKey = value; }
        }

        /// <summary>
        /// This instance's connection (closed).
        /// </summary>
        public OleDbConnection DataConnection
        {
            get
            {
                if (this.connection == null)
                    this.connection = new OleDbConnection(this.GetConnectionString());
                return this.connection;
            }
        }

        private string GetConnectionString()
        {
            string connectionString = string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}", this.DataSource);
            if (this.isReadOnly)
                connectionString += ";Mode=Read";
            return connectionString;
        }

        private void ResetConnection()
        {
            if (this.connection != null)
            {
                this.connection.Dispose();
                this.connection = null;
            }
        }

        /// <summary>
        /// A new connection to the database, or null when the database file is not there.
        /// </summary>
        public OleDbConnection GetConnection()
        {
            string path = this.DataSource;
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                return null;
            return new OleDbConnection(this.GetConnectionString());
        }

        /// <summary>
        /// Opens the connection; false instead of an exception when it cannot be opened.
        /// </summary>
        public bool OpenWithCheck(OleDbConnection conn)
        {
            if (conn == null)
                return false;
            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();
                return true;
            }
            catch (Exception ex)
            {
                Log.LoggerManager<CvLogger>.RecordMessage(ex, "Cannot open the library database.", "{5A0C63B9-2D9E-4C4B-9E0F-6A5D0F4C1E21}");
                return false;
            }
        }

        public void Fill(ref DataSet ds, string tableName, string sql)
        {
            using (OleDbDataAdapter adapter = new OleDbDataAdapter(sql, this.DataConnection))
            {
                adapter.Fill(ds, tableName);
            }
        }

        /// <summary>
        /// Writes the added, changed and deleted rows of the table. An inserted row gets the
        /// identity the database gave it in its PrimaryKey column (child rows follow through the
        /// DataSet's cascades).
        /// </summary>
        public void Update(ref DataSet ds, string tableName)
        {
            DataTable table = ds.Tables[tableName];
            string sql = string.Format("SELECT {0} FROM [{1}]",
                string.Join(", ", table.Columns.Cast<DataColumn>().Select(c => "[" + c.ColumnName + "]")), tableName);
            OleDbConnection conn = this.DataConnection;
            using (OleDbDataAdapter adapter = new OleDbDataAdapter(sql, conn))
            using (OleDbCommandBuilder builder = new OleDbCommandBuilder(adapter) { QuotePrefix = "[", QuoteSuffix = "]" })
            {
                adapter.RowUpdated += this.OnRowUpdated;
                try
                {
                    conn.Open();
                    adapter.Update(ds, tableName);
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        private void OnRowUpdated(object sender, OleDbRowUpdatedEventArgs e)
        {
            if (e.Status != UpdateStatus.Continue || e.StatementType != StatementType.Insert || !e.Row.Table.Columns.Contains(this.primaryKey))
                return;
            using (OleDbCommand identity = new OleDbCommand("SELECT @@IDENTITY", e.Command.Connection, e.Command.Transaction))
            {
                e.Row[this.primaryKey] = Convert.ToInt32(identity.ExecuteScalar(), CultureInfo.InvariantCulture);
            }
        }

        public int ExecuteNonQuery(string sql)
        {
            OleDbConnection conn = this.DataConnection;
            try
            {
                conn.Open();
                using (OleDbCommand command = new OleDbCommand(sql, conn))
                {
                    return command.ExecuteNonQuery();
                }
            }
            finally
            {
                conn.Close();
            }
        }

        public object ExecuteScalar(string sql)
        {
            OleDbConnection conn = this.DataConnection;
            try
            {
                conn.Open();
                using (OleDbCommand command = new OleDbCommand(sql, conn))
                {
                    return command.ExecuteScalar();
                }
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// The first cell converted to T; default(T) when there is none or it is NULL.
        /// </summary>
        public T ExecuteScalar<T>(string sql)
        {
            object value = this.ExecuteScalar(sql);
            if (value == null || value is DBNull)
                return default(T);
            return (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                this.ResetConnection();
            base.Dispose(disposing);
        }
    }
}
