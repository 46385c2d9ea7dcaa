/*
 * Rewrites the HomeURL and HomeEmbeddedLink columns of video rows so that they point at a cache
 * server. The bulk path fills a typed DataSet, edits the rows in memory, and writes them back. The
 * single-record path issues one UPDATE statement instead. Links are built from two templates by
 * swapping placeholder tokens for the server address and the row ID. The bulk path uses the
 * connection opened by the constructor and released by Dispose, while the single-record path opens
 * and closes its own connection.
 */
using System;
using System.Data;
using System.IO;
using System.Threading;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

using Duplicator = ElvaRiaPackageUtil.ElvaRiaVideo;

namespace ElvaRia.Cache.Manager
{
    public class WirelessLinkUpdater : IDisposable
    {
        private const string CACHE_URL 
            = @"http://{93618D1C-71E3-4119-8AF7-4F62B78DF099}:9053/Player.htm?{A1778BA9-72A9-4a71-85BC-7F16F52BD470}";
        /// <summary>
        /// The doubled quotes in this verbatim string produce literal quotes around the src
        /// attribute. It uses the same two tokens as CACHE_URL.
        /// </summary>
        private const string EMBEDDED_CACHE_URL
            = @"<script src=""http://{93618D1C-71E3-4119-8AF7-4F62B78DF099}:9053/e.js?{A1778BA9-72A9-4a71-85BC-7F16F52BD470}""></script>";
        /// <summary>
        /// Replace substitutes every occurrence of a token, so each token is filled wherever it
        /// appears in a template.
        /// </summary>
        private const string CACHE_URL_PARA_HOST = "{93618D1C-71E3-4119-8AF7-4F62B78DF099}";
        private const string CACHE_URL_PARA_RECORD_ID = "{A1778BA9-72A9-4a71-85BC-7F16F52BD470}";

        private string m_strServerAddress;
        /// <summary>
        /// Stays null if the constructor's lookup or open fails. UpdateWirelessLinks() then fails
        /// on first use, logs the error, and returns false.
        /// </summary>
        private Database hdlDbConn;

        /// <summary>
        /// Failures are logged and not thrown, so construction always succeeds. The CvNetEx helper
        /// is disposed as soon as the path has been read.
        /// </summary>
        private WirelessLinkUpdater()
        {
            CvNetEx hdlLibAccess = null;
            try
            {
                hdlLibAccess = new CvNetEx();
                hdlDbConn = new Database(hdlLibAccess.GetLibraryServerDatabasePath());
            }
            catch (Exception e) {
                ManagerLog.RecordMessage(e, null, "{1A8B4C81-FDA8-4833-BEE1-4A328E1FD546}");
            }
            finally
            {
                if (hdlLibAccess != null)
                {
                    hdlLibAccess.Dispose();
                }
            }
        }

        /// <summary>
        /// Chains to the private constructor first, so the connection is opened before the address
        /// is stored.
        /// </summary>
        public WirelessLinkUpdater(string strAddress) : this()
        {
            m_strServerAddress = strAddress;
        }

        /// <summary>
        /// The flag is ignored. The field is nulled afterwards, so a second Dispose does nothing.
        /// </summary>
        protected void Dispose(bool blDisposing)
        {
            try {
                if (hdlDbConn != null) {
                    hdlDbConn.Dispose();
                }
            }
            catch (Exception e) {
                ManagerLog.RecordMessage(e, null, "{416DAB97-87C6-4be3-8D32-6DA3B56FBAE8}");
            }
            finally {
                hdlDbConn = null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        internal bool UpdateWirelessLinks()
        {
            string strSQL = null;
            DataSet ds = null;
            Duplicator dupTable = null;

            try {
                // The backslash is integer division, and MOD 2 picks out a single bit: bit value 4
                // must be clear and bit value 32 set. For example, HomeStatus 33 gives 33\4=8
                // (even) and 33\32=1 (odd), so it is included. HomeStatus 36 gives 36\4=9 (odd),
                // so it is excluded.
                strSQL = string.Format(
                    @"SELECT * FROM CV_Videos WHERE ObjectTypeID = 1 AND ((HomeStatus \ {0}) MOD 2 = 0) AND ((HomeStatus \ {1}) MOD 2 = 1) AND SourceURL <> '{2}';", 
                    4, 32, "http://home.videoportal.example/");

                dupTable = new Duplicator();
                dupTable.EnforceConstraints = false;
                // Fill takes a ref DataSet, so the typed set is passed through this base-typed
                // variable, and the rows land in dupTable.CV_Videos.
                ds = dupTable;
                hdlDbConn.Fill(ref ds, dupTable.CV_Videos.TableName, strSQL);

                // Rows must be edited before Update runs, because Update writes back only the
                // changes recorded on the filled rows.
                UpdateWirelessLinks(dupTable.CV_Videos);

                hdlDbConn.Update(ref ds, dupTable.CV_Videos.TableName);

                return true;
            }
            catch (Exception e) {
                ManagerLog.RecordMessage(e, null, "{7BAC10C2-6127-42d5-AA50-4957C238A049}");
                return false;
            }
        }

        /// <summary>
        /// Points each row's links at the cache server address.
        /// </summary>
        internal void UpdateWirelessLinks(Duplicator.CV_VideosDataTable table)
        {
            // An error on one row is logged and that row is skipped, while the rest are still
            // rewritten. ThreadAbortException is rethrown instead.
            foreach (Duplicator.CV_VideosRow currentRow in table.Rows)
            {
                string strWirelessLink = null;
                string strWirelessLinkEmbeded = null;
                try
                {
                    strWirelessLink = CACHE_URL;
                    strWirelessLink = strWirelessLink.Replace(CACHE_URL_PARA_HOST, m_strServerAddress);
                    strWirelessLink = strWirelessLink.Replace(CACHE_URL_PARA_RECORD_ID, currentRow.ID.ToString());
                    strWirelessLinkEmbeded = EMBEDDED_CACHE_URL;
                    strWirelessLinkEmbeded = strWirelessLinkEmbeded.Replace(CACHE_URL_PARA_HOST, m_strServerAddress);
                    strWirelessLinkEmbeded = strWirelessLinkEmbeded.Replace(CACHE_URL_PARA_RECORD_ID, currentRow.ID.ToString());
                    currentRow.HomeURL = strWirelessLink;
                    currentRow.HomeEmbeddedLink = strWirelessLinkEmbeded;
                }
                catch (ThreadAbortException e) {
                    throw e;
                }
                catch (Exception e) {
                    ManagerLog.RecordMessage(e, null, "{58A553AA-CA18-45f0-94E0-408021D42AC3}");
                    continue;
                }
            }
        }

        /// <summary>
        /// Uses the address argument, not the stored one, and its own connection, so it works apart
        /// from Dispose. An empty address returns false. A null address throws at Length, is
        /// caught, and returns false.
        /// </summary>
        public bool UpdateWirelessLink(int intRecordId, string strAddress)
        {
            bool blIsSuccessful = true;

            string strNewServerAddress = string.Empty;
            string strNewWirelessLink = string.Empty;
            string strNewWirelessLinkEmbeded = string.Empty;
            string strDatabasePath = string.Empty;
            string strSQL = string.Empty;

            CvNetEx hdlLibAccess = null;
            Database hdlAccessDbConn = null;

            try
            {
                hdlLibAccess = new CvNetEx();
                strNewServerAddress = strAddress;
                if (strNewServerAddress.Length == 0)
                {
                    return false;
                }

                strDatabasePath = hdlLibAccess.GetLibraryServerDatabasePath();
                // This throw is inside the try block, so the catch below turns a missing file into
                // a false result.
                if (!File.Exists(strDatabasePath))
                {
                    throw new FileNotFoundException("Cannot find database file. File: " + strDatabasePath);
                }

                hdlAccessDbConn = new Database(strDatabasePath);

                strNewWirelessLink = CACHE_URL;
                strNewWirelessLink = strNewWirelessLink.Replace(CACHE_URL_PARA_HOST, strNewServerAddress);
                strNewWirelessLink = strNewWirelessLink.Replace(CACHE_URL_PARA_RECORD_ID, intRecordId.ToString());
                strNewWirelessLinkEmbeded = EMBEDDED_CACHE_URL;
                strNewWirelessLinkEmbeded = strNewWirelessLinkEmbeded.Replace(CACHE_URL_PARA_HOST, strNewServerAddress);
                strNewWirelessLinkEmbeded = strNewWirelessLinkEmbeded.Replace(CACHE_URL_PARA_RECORD_ID, intRecordId.ToString());
                // Single quotes in the links are doubled to keep them inside the SQL literals. The
                // WHERE clause matches only this ID with ObjectTypeID 1 and bit value 32 set;
                // unlike the bulk query, bit 4 is not tested. The affected-row count is not
                // checked, so a record that matches nothing still returns true.
                strSQL = "UPDATE CV_Videos SET HomeUrl = '" + strNewWirelessLink.Replace("'", "''")
                    + "', HomeEmbeddedLink = '" + strNewWirelessLinkEmbeded.Replace("'", "''") + "'"
                    + " WHERE ID = " + intRecordId
                    + " AND ObjectTypeID = " + 1
                    + " AND (HomeStatus \\ " + 32
                    + ") MOD 2 = 1 AND SourceURL <> 'http://home.videoportal.example/'; ";

                hdlAccessDbConn.ExecuteNonQuery(strSQL);

                return blIsSuccessful;
            }
            catch (ThreadAbortException e) {
                throw e;
            }
            catch (Exception e) {
                Console.WriteLine(e.ToString());
                return false;
            }
            finally {
                // Only the connection opened by this method is disposed here; the instance's own
                // connection is left alone.
                if (hdlAccessDbConn != null) {
                    hdlAccessDbConn.Dispose();
                }
            }
        }
    }
}
