/*
 * Library data source that fills itself from the database file, either reading it in place or
 * reading a temporary copy; its paths default to the LibraryInfo values.
 */
using System.IO;
using ElvaRia.Data.Local;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    public class LibraryDataSource : CvdbReaderFromDataSet, ILibraryDataSource
    {
        public bool DirectFileAccess { get; set; }
        public string DatabaseFilePath { get; set; }
        public LibraryDataSource() : base()
        {
            this.DatabaseFilePath = LibraryInfo.DatabaseFilePath;
            this.BinaryDirPath = LibraryInfo.BinaryDirPath;
            this.LocalCacheDirPath = LibraryInfo.LocalCacheDirPath;
            this.DirectFileAccess = true;
        }
        public virtual void LoadLibraryContent()
        {
            // Without direct access, the file is copied under a name from CvTempFileController and
            // loaded from that copy; File.Copy throws if the source file is missing.
            if (this.DirectFileAccess)
            {
                this.LoadLibraryContent(this.DatabaseFilePath);
            }
            else
            {
                using (CvTempFileController fileController = new CvTempFileController())
                {
                    string tempFile = fileController.GetTempFile(Path.GetExtension(this.DatabaseFilePath), true);
                    File.Copy(this.DatabaseFilePath, tempFile);
                    this.LoadLibraryContent(tempFile);
                }
            }
        }

        /// <summary>
        /// Explicit ILibraryDataSource member that forwards to the inherited RawData.
        /// </summary>
        ElvaRiaPackageUtil.ElvaRiaVideo ILibraryDataSource.RawData
        {
            get
            {
                return this.RawData;
            }
        }
    }
}
