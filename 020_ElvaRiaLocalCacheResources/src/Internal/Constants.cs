namespace ElvaRia.LocalCache.Resources.Internal
{
    /// <summary>
    /// Represents the constants used in this assembly.
    /// </summary>
    internal static class Constants
    {
        /// <summary>
        /// The resource name of the native resource DLL.
        /// </summary>
        internal const string NativeResourceName = "Data/ElvaRia.Native.dll";

        /// <summary>
        /// The resource name of the text resource DLL.
        /// </summary>
        internal const string TextResourceName = "Data/ElvaRia.LocalCache.Text.dll";

        /// <summary>
        /// The length of the encryption key.
        /// </summary>
        internal const int KeyLength = 32;

        /// <summary>
        /// The length of the encryption initialisation vector.
        /// </summary>
        internal const int VectorLength = 16;
    }
}
