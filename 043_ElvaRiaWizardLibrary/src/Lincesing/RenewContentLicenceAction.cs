/*
 * When the LicenseAllContent option is set, it regenerates LicenseKey for the qualifying rows of
 * CV_Videos in the CVDB Access database, using the Library product license.
 * ValidateContentLicenseAction handles the opposite case. Execute builds a CvLicense from the
 * license XML and opens the connection found by CreateConnection. Inside one transaction,
 * LoadVideoIds selects the row IDs and RenewLicences rewrites each key. Rollback does nothing, so
 * once the keys are committed they stay renewed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

using ElvaRia.ServiceModel;
using ElvaRia.License;
using ElvaRia.IO;

using Microsoft.Win32;
using ElvaRiaPackageUtil;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class RenewContentLicenceAction : ObjectWithSite, IAction
    {
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var status = Site.GetService<IStatusBarService>();

            var model = (ActivateModel)data;
            var activateData = model.ActivateData;
            if (activateData != null && activateData.Options.LicenseAllContent)
            {
                // SingleOrDefault gives null when there is no licensed Library entry with license
                // text, and throws if there are several.
                var libraryLicense = activateData.ProductLicenses.Where(product => product.IsLicensed && product.Product == "Library" && !String.IsNullOrEmpty(product.License)).SingleOrDefault();
                // Check content license
                status.SafeSetStatus("Validating ElvaRia content.");

                // ContentLibraries is only checked for null here; its contents are not used when
                // renewing.
                if (libraryLicense != null && activateData.ContentLibraries != null)
                {
                    CvLicense lic = CreateCVLicense(libraryLicense);
                    using (OleDbConnection connection = CreateConnection())
                    {
                        connection.Open();
                        // Reads and updates share this transaction, and Commit is reached only if
                        // every update succeeds.
                        OleDbTransaction tx = connection.BeginTransaction();
                        var ids = LoadVideoIds(connection, tx);

                        RenewLicences(lic, connection, tx, ids);
                        tx.Commit();
                    }
                }
            }
        }

        private void RenewLicences(CvLicense lic, OleDbConnection connection, OleDbTransaction tx, int[] ids)
        {
            var logger = Site.GetService<ILogger>();
            // With no IDs the method returns before the progress monitor is touched.
            if (ids.Length == 0)
                return;
            var monitor = Site.GetService<IProgressMonitor>();
            if (monitor != null)
            {
                monitor.Minimum = 0;
                // The maximum equals the ID count because each ID advances Value by one.
                monitor.Maximum = ids.Length;
                monitor.Value = 0;
                monitor.Style = ProgressMonitorStyle.Block;
            }
            // One command is reused for every row, with only its parameter values changed in the
            // loop.
            var updateCommand = connection.CreateCommand();
            updateCommand.CommandText = "update cv_videos set LicenseKey = @licenseKey where id = @id";
            // OLE DB matches parameters by position, so adding licenseKey before id must follow
            // the order of the placeholders in the SQL.
            updateCommand.Parameters.Add("licenseKey", OleDbType.VarChar);
            updateCommand.Parameters.Add("id", OleDbType.Integer);
            updateCommand.Transaction = tx;
            foreach (var id in ids)
            {
                // Each row's key is derived from its own ID with the library licence, so different
                // rows get different keys.
                var licenseKey = lic.GenerateCvdbLicenseKey(id).ToString();
                updateCommand.Parameters["licenseKey"].Value = licenseKey;
                updateCommand.Parameters["id"].Value = id;
                updateCommand.ExecuteNonQuery();
                logger.SafeLogMessage("validateContent", "Video {0} renewed.", id);
                if (monitor != null)
                    monitor.Value++;
            }
        }

        /// <summary>
        /// Parses the decrypted Library license XML and keeps its licence_name and licence_key
        /// attributes as the CvLicense name and key.
        /// </summary>
        private static CvLicense CreateCVLicense(ProductLicense libraryLicense)
        {
            string decryptLicense = ElvaRia.License.Encryption.Decrypt(libraryLicense.License);
            var license = XElement.Parse(decryptLicense);
            var licenseName = (string)license.Attribute("licence_name");
            var licenceKey = (string)license.Attribute("licence_key");
            return new CvLicense { Name = licenseName, Key = licenceKey };
        }

        /// <summary>
        /// Selects videos that have an item code, plus videos without one that already hold a
        /// LicenseKey other than empty or '0'. An ID that GetInt32 cannot read is logged and
        /// skipped, so the returned array can be shorter than the row count.
        /// </summary>
        private int[] LoadVideoIds(OleDbConnection connection, OleDbTransaction tx)
        {
            var cmd = connection.CreateCommand();
            cmd.CommandText = @"SELECT ID
FROM            CV_Videos
WHERE        (ItemCode IS NOT NULL AND ItemCode <> '') OR
                         ((ItemCode IS NULL OR
                         ItemCode = '') AND LicenseKey is not null and licensekey <> '0' and licenseKey <> '')";
            cmd.Transaction = tx;
            var result = new List<int>();
            using (IDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    try
                    {
                        result.Add(reader.GetInt32(0));
                    }
                    catch (Exception ex)
                    {
                        Site.GetService<ILogger>().SafeLogMessage("ValidContent", string.Format("Error: {0}", ex.ToString()));
                    }
                }
            }
            return result.ToArray();
        }

        public void Rollback(IWizardData data)
        {
        }

        /// <summary>
        /// Looks for the database in this order: the DatabasePath registry value, then CVDB.mdb
        /// under LibraryServerAppPath, then CVDB.mdb next to the running executable. It opens the
        /// file with the Jet 4.0 provider and throws IOException naming the path when the file does
        /// not exist.
        /// </summary>
        private OleDbConnection CreateConnection()
        {
            Site.GetService<ILogger>().SafeLogMessage("ValidContent", "Searching database path");
            String path = null;
            var software = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library");
            if (software != null)
            {
                path = (string)software.GetValue("DatabasePath");
                if (String.IsNullOrEmpty(path))
                {
                    path = (string)software.GetValue("LibraryServerAppPath");
                    if (!string.IsNullOrEmpty(path))
                        path = LongPath.Combine(path, "CVDB.mdb");
                }
                // The key is closed here, so it is released before any fallback path is tried.
                software.Close();
            }
            if (string.IsNullOrEmpty(path))
                path = LongPath.Combine(LongPath.GetDirectoryName(Application.ExecutablePath), "CVDB.mdb");
            if (LongPathFile.Exists(path))
                return new OleDbConnection(string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=\"{0}\"", path));
            throw new IOException(string.Format("{0} does not exist", path));
        }
        #endregion
    }
}
