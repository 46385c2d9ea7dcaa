using System.IO;

using ElvaRia.Upload.Components.Controller.Database;


namespace ElvaRia.Upload.Components.Controller.Services
{
    /// <summary>
    /// Represents a online file to be manipulated.
    /// </summary>
    public class FileSyncParameter
    {
        #region Public Properties
        /// <summary>
        /// Gets or sets the ID of the file item to be syncrhonized.
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Gets or sets the path to the database file.
        /// </summary>
        public string DatabaseFilePath { get; set; }

        /// <summary>
        /// Gets or sets the file hash code.
        /// </summary>
        public string Checksum { get; set; }

        /// <summary>
        /// Gets or sets the online file Path.
        /// </summary>
        public string FilePath { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the file has been encrypted.
        /// </summary>
        public bool FileEncrypted { get; set; }

        /// <summary>
        /// Gets or sets the location of the file.
        /// </summary>
        public DataLocations Location { get; set; }

        /// <summary>
        /// Gets or sets the sync result of last performed operation.
        /// </summary>
        public FileSyncResults Result { get; set; }
        #endregion
    }
}
