/*
 * When the LicenseAllContent option is off, it sets LicenseKey in CV_Videos of the CVDB Access
 * database according to which content libraries are licensed. Item codes of licensed libraries get
 * a generated key, and the remaining item codes have their key set to NULL. Both passes run in one
 * transaction that is rolled back and rethrown on any error, and they share one progress monitor
 * that is reset at the end. Rollback does nothing.
 */
using System;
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
    public class ValidateContentLicenseAction : ObjectWithSite, IAction
    {
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var logger = Site.GetService<ILogger>();
            var status = Site.GetService<IStatusBarService>();

            var model = (ActivateModel)data;
            var activateData = model.ActivateData;
            if (activateData!=null && !activateData.Options.LicenseAllContent)
            {
                // SingleOrDefault gives null when no licensed Library entry has license text, and
                // throws if there are several.
                var libraryLicense = activateData.ProductLicenses.Where(product => product.IsLicensed && product.Product == "Library" && !String.IsNullOrEmpty(product.License)).SingleOrDefault();
                // Check content license
                status.SafeSetStatus("Validating ElvaRia content.");

                if (libraryLicense != null && activateData.ContentLibraries != null)
                {
                    logger.SafeLogMessage("ValidContent", "Checking invalid videos.");
                    var license = XElement.Parse(ElvaRia.License.Encryption.Decrypt(libraryLicense.License));
                    var licenseName = (string)license.Attribute("licence_name");
                    var licenceKey = (string)license.Attribute("licence_key");
                    // Holds every item code of every content library, duplicates included; it sets
                    // the progress maximum and decides whether the database is opened at all.
                    var needValidate = activateData.ContentLibraries.SelectMany(library => library.ItemCodes).ToArray();
                    // Despite its name, this holds the item codes of libraries that have a
                    // licensed ContentLicenses entry with the same name; UpdateValids gives these
                    // codes keys.
                    var needInvalidate = activateData.ContentLibraries.Where(library => activateData.ContentLicenses.Any(l => l.LibraryName == library.Name && l.IsLicensed))
                        .SelectMany(library => library.ItemCodes).ToArray();
                    // Except yields the distinct codes that appear in no licensed library.
                    // Example: licensed A {x,y} and unlicensed B {y,z} give needValidate
                    // [x,y,y,z], licensed codes [x,y] and needs {z}, so y stays enabled.
                    var needs = needValidate.Except<string>(needInvalidate).ToArray();

                    logger.SafeLogMessage("ValidContent", "{0} invalid videos.", needs.Length);

                    // If the libraries have no item codes at all, the database is not opened.
                    if (needValidate.Length > 0)
                    {
                        using (var connection = CreateConnection())
                        {
                            connection.Open();
                            var tx = connection.BeginTransaction();

                            var progressMonitor = Site.GetService<IProgressMonitor>();
                            if (progressMonitor != null)
                            {
                                progressMonitor.Minimum = 0;
                                progressMonitor.Maximum = needValidate.Length;
                                progressMonitor.Value = 0;
                            }
                            try
                            {
                                // The two code sets are disjoint, so enabling first and disabling
                                // second never touches the same item code twice.
                                UpdateValids(licenseName, licenceKey, needInvalidate, connection, tx, progressMonitor);
                                UpdateInvalids(needs, connection, tx, progressMonitor);
                                tx.Commit();
                            }
                            catch
                            {
                                // The transaction is rolled back before the exception is rethrown,
                                // so a failure leaves no partial update committed.
                                if (tx != null) tx.Rollback();
                                throw;
                            }
                            finally
                            {
                                // Resets the monitor on success and on failure alike.
                                if (progressMonitor != null) progressMonitor.Value = 0;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Clears LicenseKey on every row with the given item code and logs a warning only when at
        /// least one row changed; each code advances progress by one.
        /// </summary>
        private void UpdateInvalids(string[] invalids, OleDbConnection connection, OleDbTransaction tx, IProgressMonitor progressMonitor)
        {
            var logger = Site.GetService<ILogger>();
            var checkCommand = connection.CreateCommand();
            checkCommand.CommandText = @"update cv_videos set LicenseKey = NULL where ItemCode = @itemCode";
            checkCommand.Transaction = tx;
            checkCommand.Parameters.Add("itemCode", OleDbType.VarChar);
            foreach (var itemCode in invalids)
            {
                checkCommand.Parameters["itemCode"].Value = itemCode;
                if (checkCommand.ExecuteNonQuery() > 0)
                    logger.SafeLogWarning("validateContent", "Item code {0} disabled.", itemCode);

                if (progressMonitor != null) progressMonitor.Value++;
            }
        }

        /// <summary>
        /// For each item code, it finds a video ID and writes a key generated from that ID with the
        /// licence name and key. ExecuteScalar returns only the first matching row, so only one row
        /// per code is updated. Codes with no row still advance the progress bar.
        /// </summary>
        private void UpdateValids(string licenceName, string licenceKey, string[] validItems, OleDbConnection connection, OleDbTransaction tx, IProgressMonitor progressMonitor)
        {
            var logger = Site.GetService<ILogger>();
            var checkIDCommand = connection.CreateCommand();
            checkIDCommand.CommandText = @"select id from cv_videos where ItemCode = @itemCode";
            checkIDCommand.Parameters.Add("itemcode", OleDbType.VarChar);
            checkIDCommand.Transaction = tx;

            var updateCommand = connection.CreateCommand();
            updateCommand.CommandText = @"update cv_videos set LicenseKey = @licenseKey where id = @id";
            updateCommand.Parameters.Add("licenseKey", OleDbType.VarChar);
            updateCommand.Parameters.Add("id", OleDbType.Integer);
            updateCommand.Transaction = tx;
            var lic = new CvLicense();
            lic.Name = licenceName;
            lic.Key = licenceKey;
            foreach (var validItem in validItems)
            {
                // The parameter is addressed by index because OLE DB binds by position; the name
                // given when adding it is not used.
                checkIDCommand.Parameters[0].Value = validItem;
                var objID = checkIDCommand.ExecuteScalar();
                if (objID != null && !(objID is DBNull))
                {
                    // The unboxing cast requires the ID column to come back as a 32-bit integer.
                    int id = (int)objID;
                    var licenseKey = lic.GenerateCvdbLicenseKey(id).ToString();
                    updateCommand.Parameters["licenseKey"].Value = licenseKey;
                    updateCommand.Parameters["id"].Value = id;
                    updateCommand.ExecuteNonQuery();
                    logger.SafeLogMessage("validateContent", "Video {0} : {1} enabled.", id, validItem);
                }
                if (progressMonitor != null)
                    progressMonitor.Value++;
            }
        }

        /// <summary>
        /// Uses the same lookup order as the renew action: DatabasePath, then CVDB.mdb under
        /// LibraryServerAppPath, then CVDB.mdb next to the executable. Here the existence check
        /// uses File.Exists. A missing file throws IOException naming the path.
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
                software.Close();
            }
            if (string.IsNullOrEmpty(path))
                path = LongPath.Combine(LongPath.GetDirectoryName(Application.ExecutablePath), "CVDB.mdb");
            if (File.Exists(path))
                return new OleDbConnection(string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=\"{0}\"", path));
            throw new IOException(string.Format("{0} does not exist", path));
        }

        public void Rollback(IWizardData data)
        {
        }
        #endregion
    }
}
