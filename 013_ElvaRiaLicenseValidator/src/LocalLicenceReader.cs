/*
 * Locates and loads licence data stored beside the library server database: an activation file in
 * the database's folder and a tree of content licence folders under it. Callers first derive the
 * activation file path, then pass it on to find the folder tree or to load ActivateData.
 */
using System;
using System.IO;
using System.Xml.Linq;
using ElvaRiaPackageUtil;

namespace ElvaRia.License.Validator
{
    class LocalLicenceReader
    {
        public const string DEFAULT_LICENCE_FILE_NAME = "activation.cvlic";

        /// <summary>
        /// Example: a database in folder X gives X\activation.cvlic. The CvNetEx instance is
        /// disposed before the folder is checked, and a null or empty folder raises
        /// DirectoryNotFoundException.
        /// </summary>
        public static string GetDefaultLicenceDataFilePath()
        {
            string licenceFileFolderPath = null;

            using (CvNetEx cv = new CvNetEx())
            {
                var databasePath = cv.GetLibraryServerDatabasePath();
                licenceFileFolderPath = Path.GetDirectoryName(databasePath);
            }

            if (!String.IsNullOrEmpty(licenceFileFolderPath))
            {
                return Path.Combine(licenceFileFolderPath, DEFAULT_LICENCE_FILE_NAME);
            }
            throw new DirectoryNotFoundException("Cannot find library database file location to locate licence data file.");
        }

        /// <summary>
        /// Returns every subdirectory at any depth below Licences\Content Licences next to the
        /// given file, not that folder itself, or an empty array if it does not exist.
        /// </summary>
        public static string[] GetDefaultLicenceDataSetDirPath(string defaultLicenceFilePath)
        {
            string licenceDataDirPath = Path.GetDirectoryName(defaultLicenceFilePath);

            string licenceDataSetDirPath = Path.Combine(licenceDataDirPath, @"Licences\Content Licences");

            if (Directory.Exists(licenceDataSetDirPath))
            {
                return Directory.GetDirectories(licenceDataSetDirPath, "*", SearchOption.AllDirectories);
            }

            return new string[] { };
        }

        public static ActivateData GetLicenceData(string licenceDataFilePath)
        {
            if (File.Exists(licenceDataFilePath))
            {
                using (FileStream fs = new FileStream(licenceDataFilePath, FileMode.Open, FileAccess.Read))
                using (System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(fs))
                {
                    // Clearing the resolver stops the reader from fetching external DTDs or
                    // entities referenced by the file.
                    reader.XmlResolver = null;
                    XElement licenceDoc = XElement.Load(reader);
                    return ActivateData.LoadFromXElement(licenceDoc);
                }
            }
            throw new FileNotFoundException(String.Format("Cannot find licence data file. {0}", licenceDataFilePath));
        }
    }
}
