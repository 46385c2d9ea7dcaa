/*
 * Finds licence files on local disk and reads them into activation data. The constructor seeds one
 * default licence file and the directories around it. GetActivationData merges the files found in
 * those directories with the explicit files, then reads each one. Any file that fails is put in
 * either the invalid list or the corrupted list, and those lists are filled only when enumeration
 * finishes. A static helper separately filters a video dataset's rows.
 */
namespace ElvaRia.License.Validator
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;

    using CV_VideosRow = ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow;

    public class LocalLicenceRepository : ILicenceRepository
    {
        public const string LICENCE_FILE_EXTENSION = ".cvlic";

        public CustomInfo Licensee { get; set; }

        /// <summary>
        /// Function that defines the list of directories where licence files can be located.
        /// </summary>
        public IEnumerable<string> LicenceDirectories { get; set; }

        /// <summary>
        /// Function that defines the list of explicit file paths to licence files.
        /// </summary>
        public IEnumerable<string> LicenceFiles { get; set; }

        /// <summary>
        /// List of file paths to licence files that cannot be read from.
        /// </summary>
        public IEnumerable<string> CorruptedLicenceFiles { get; set; }

        /// <summary>
        /// List of file paths to licence files that do not have a valid (our) signature.
        /// </summary>
        public IEnumerable<string> InvalidLicenceFiles { get; set; }

        #region Public methods

        /// <summary>
        /// Keeps rows with ObjectTypeID 1 whose LocationRef is not positive, or is not a multiple
        /// of ID times 8379. The inner join on CategoryID also drops rows with no matching
        /// category. For example, with ID 2 a LocationRef of 16758 is excluded and 100 is kept. The
        /// query is deferred and runs on each enumeration.
        /// </summary>
        public static IEnumerable<CV_VideosRow> GetLicensedRecordList(ElvaRiaPackageUtil.ElvaRiaVideo dsLib)
        {
            var recordType = 1;

            var recordPublicList =
                from recordRow in dsLib.CV_Videos
                where
                    recordRow.ObjectTypeID == recordType
                    && (recordRow.LocationRef <= 0
                        || (recordRow.LocationRef % (recordRow.ID * 8379L)) != 0)
                join categoryRow in dsLib.CV_Categories on recordRow.CategoryID equals categoryRow.ID
                select recordRow;

            return recordPublicList;
        }

        #endregion Public methods

        public LocalLicenceRepository()
        {
            IntializeRepositoryData();
        }

        /// <summary>
        /// Returns the list of licence file (full) paths, as defined by the collection of directories,
        /// and the licence file path itself.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<string> GetFullLicenceFileList()
        {
            var srcLicenceFiles = new List<string>();

            var licenceFilesFromDirs = GetLicenceFilesFromDirecotries(LicenceDirectories);
            srcLicenceFiles.AddRange(licenceFilesFromDirs);

            if (LicenceFiles != null)
            {
                foreach (var licenceFile in LicenceFiles)
                {
                    // Relative entries are resolved against the process's current directory before
                    // duplicates are removed.
                    srcLicenceFiles.Add(Path.GetFullPath(licenceFile));
                }
            }

            var licenceFileList = srcLicenceFiles.Distinct().OrderBy(filePath => filePath);

            return licenceFileList;
        }

        /// <summary>
        /// Iterator method: nothing runs until enumeration starts, including the reset below. The
        /// failure lists are assigned only after the last file, so they read null during
        /// enumeration or after an abandoned loop.
        /// </summary>
        public IEnumerable<ActivateData> GetActivationData()
        {
            var licenceDataFileList = GetFullLicenceFileList();

            var corruptedLicenceFileList = new List<string>();
            var invalidLicenceFileList = new List<string>();

            // Reset these fields, since they can get called multiple times but we don't want
            // duplicate entries.
            CorruptedLicenceFiles = null;
            InvalidLicenceFiles = null;

            foreach (var licenceDataFilePath in licenceDataFileList)
            {
                ActivateData licenceData = null;

                // Each file is read separately, so one bad file does not stop the rest.
                // ThreadAbortException is rethrown rather than logged as a bad file.
                try
                {
                    licenceData = LocalLicenceReader.GetLicenceData(licenceDataFilePath);
                }
                catch (System.Threading.ThreadAbortException)
                {
                    throw;
                }
                catch (LicenseException ex)
                {
                    // A LicenseException puts the file on the invalid list, while any other
                    // exception marks it as corrupted.
                    invalidLicenceFileList.Add(licenceDataFilePath);
                    System.Console.WriteLine(ex.ToString());
                }
                catch (Exception ex)
                {
                    corruptedLicenceFileList.Add(licenceDataFilePath);
                    System.Console.WriteLine(ex.ToString());
                }

                // A file that failed leaves licenceData null and yields nothing.
                if (licenceData != null)
                {
                    if (Licensee == null)
                        yield return licenceData;
                    else
                        yield return licenceData;
                }
            }

            CorruptedLicenceFiles = corruptedLicenceFileList;
            InvalidLicenceFiles = invalidLicenceFileList;
        }

        #region Private methods

        /// <summary>
        /// Makes the default licence file the only explicit file. Its folder and the reader's
        /// data-set directories become the search directories.
        /// </summary>
        private void IntializeRepositoryData()
        {
            // Settup the full path on the licence file.
            var defLicenceDataFilePath = LocalLicenceReader.GetDefaultLicenceDataFilePath();

            var licenceFileList = new List<string>();
            licenceFileList.Add(defLicenceDataFilePath);

            LicenceFiles = licenceFileList.Distinct();

            var licenceDirectories = new List<string>();
            licenceDirectories.Add(Path.GetDirectoryName(defLicenceDataFilePath));
            licenceDirectories.AddRange(LocalLicenceReader.GetDefaultLicenceDataSetDirPath(defLicenceDataFilePath));
            
            LicenceDirectories = licenceDirectories.Distinct();
        }

        private IEnumerable<string> GetLicenceFilesFromDirecotries(IEnumerable<string> srcDirPaths)
        {
            var licenceFileList = new List<string>();

            // Each entry goes through Path.GetDirectoryName, so the parent part is what gets
            // searched: C:\a\b searches C:\a. A null result fails Directory.Exists and is skipped.
            foreach (var srcDirPath in srcDirPaths)
            {
                var dirPath = Path.GetDirectoryName(srcDirPath);

                if (Directory.Exists(dirPath))
                {
                    // Only the top level is searched, for names ending in the licence extension.
                    var fileList = Directory.GetFiles(dirPath, string.Format("*{0}", LICENCE_FILE_EXTENSION), SearchOption.TopDirectoryOnly);
                    licenceFileList.AddRange(fileList);
                }
            }

            // ToArray makes the scan happen once, here, and not again on each later enumeration.
            return licenceFileList.Distinct().ToArray();
        }

        #endregion Private methods
    }
}
