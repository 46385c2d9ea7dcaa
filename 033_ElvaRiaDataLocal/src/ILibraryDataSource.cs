using System.Linq;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    /// <summary>
    /// A provider to locate source of information.
    /// </summary>
    public interface ILibraryDataSource
    {
        /// <summary>
        /// Both paths are read-write, so a caller can repoint the source between loads.
        /// </summary>
        string DatabaseFilePath { get; set; }

        string BinaryDirPath { get; set; }

        /// <summary>
        /// The loaded ElvaRiaVideo object.
        /// </summary>
        ElvaRiaVideo RawData { get; }

        /// <summary>
        /// Load content from assign file location.
        /// </summary>
        void LoadLibraryContent();
    }
}
