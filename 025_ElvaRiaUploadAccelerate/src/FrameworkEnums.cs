namespace ElvaRia.Upload.Accelerate
{
    /// <summary>
    /// The available options of repository.
    /// </summary>
    public enum RepositoryTypes
    {
        /// <summary>
        /// Zero is the default of an unassigned field, so an uninitialised repository type reads as
        /// Unknown rather than a real type.
        /// </summary>
        Unknown = 0,

        File,
        Library,
        Package,
        Temporary,
        CacheFiles,
        EncryptedPackageFileRepository,
        cvLocalPackageFile
    }
}

namespace ElvaRia.Upload.Accelerate.Controllers
{
    /// <summary>
    /// The available options of converter.
    /// </summary>
    public enum ConverterTypes
    {
        /// <summary>
        /// Indicates the intel quick sync.
        /// </summary>
        IntelQuickSync,

        /// <summary>
        /// Indicates the elecard mpeg4 part2.
        /// </summary>
        Elecard,

        // Names the callers use for the converters above.
        CvH264Converter = IntelQuickSync,
        ElecardH264GpgpuConverter = Elecard
    }
}
