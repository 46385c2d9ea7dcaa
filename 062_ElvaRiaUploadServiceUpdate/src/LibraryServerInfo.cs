/*
 * Library server paths fetched once at construction through a CvNetEx instance that is disposed
 * right after; ServiceUpdater registers one per update run as ILibraryInfo.
 */
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Service.Update
{
    class LibraryServerInfo : ILibraryInfo
    {
        #region ILibraryInfo Members

        public string DatabaseFilePath { get; set; }

        public string BinaryDirPath { get; set; }

        #endregion

        public LibraryServerInfo()
        {
            using (CvNetEx netEx = new CvNetEx())
            {
                DatabaseFilePath = netEx.GetLibraryServerDatabasePath();
                BinaryDirPath = netEx.GetLibraryServerDataPath();
            }
        }
    }
}
