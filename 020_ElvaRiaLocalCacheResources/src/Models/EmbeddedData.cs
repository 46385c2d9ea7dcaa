namespace ElvaRia.LocalCache.Resources.Models
{
    /// <summary>
    /// This holds one embedded resource split into its parts. Key and Vector are the UTF-8 text of
    /// the first 32 and the next 16 bytes, and Data is everything after them.
    /// </summary>
    public class EmbeddedData
    {
        /// <summary>
        /// Gets or sets the encryption key.
        /// </summary>
        public string Key
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the encryption initialisation vector.
        /// </summary>
        public string Vector
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the corresponding encrypted data.
        /// </summary>
        public byte[] Data
        {
            get;
            set;
        }
    }
}
