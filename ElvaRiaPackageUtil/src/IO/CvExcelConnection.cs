using System;
using System.Data;
using System.Data.OleDb;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// An Excel workbook opened as a database through Jet (Excel 8.0).
    /// </summary>
    public class CvExcelConnection : IDisposable
    {
        protected OleDbConnection hdlDataConn;
        private readonly string strExcelFilePath;

        public CvExcelConnection(string excelFilePath)
        {
            this.strExcelFilePath = excelFilePath;
            this.HasHeaderRow = true;
        }

        /// <summary>
        /// Whether the first row of a sheet holds the column names (HDR=YES).
        /// </summary>
        public bool HasHeaderRow { get; set; }

        public void OpenConnection()
        {
            if (this.hdlDataConn == null)
                this.hdlDataConn = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + this.strExcelFilePath +
                    ";Extended Properties=\"Excel 8.0;HDR=" + (this.HasHeaderRow ? "YES" : "NO") + ";\"");
            if (this.hdlDataConn.State != ConnectionState.Open)
                this.hdlDataConn.Open();
        }

        public void CloseConnection()
        {
            if (this.hdlDataConn != null && this.hdlDataConn.State != ConnectionState.Closed)
                this.hdlDataConn.Close();
        }

        public void Dispose()
        {
            CloseConnection();
            if (this.hdlDataConn != null)
            {
                this.hdlDataConn.Dispose();
                this.hdlDataConn = null;
            }
        }
    }
}
