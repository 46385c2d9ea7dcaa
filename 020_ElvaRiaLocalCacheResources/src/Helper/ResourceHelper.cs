using ElvaRia.LocalCache.Resources.Models;
using System;
using System.IO;
using System.Reflection;
using System.Text;

namespace ElvaRia.LocalCache.Resources.Helper
{
    /// <summary>
    /// Helper methods to load and utilise embedded resources.
    /// </summary>
    public static class ResourceHelper
    {
        /// <summary>
        /// Gets the embedded data contained in an embedded resource.
        /// </summary>
        /// <param name="resourceName">The resource name.</param>
        public static EmbeddedData GetEmbeddedData(string resourceName)
        {
            // The call made here resolves the calling assembly as this library, so the resource is
            // looked up in this library's own manifest.
            var resource = GetEmbeddedResourceAsBytes(resourceName);
            if (resource != null)
            {
                // The resource must be at least 48 bytes long. A shorter one makes the length
                // below negative, or makes BlockCopy throw.
                byte[] keyBytes = new byte[Internal.Constants.KeyLength];
                Buffer.BlockCopy(resource, 0, keyBytes, 0, Internal.Constants.KeyLength);

                byte[] vectorBytes = new byte[Internal.Constants.VectorLength];
                Buffer.BlockCopy(resource, Internal.Constants.KeyLength, vectorBytes, 0, Internal.Constants.VectorLength);

                // The data part is whatever follows the first 48 bytes. For a 148-byte resource,
                // it is 100 bytes.
                byte[] dataBytes = new byte[resource.Length - Internal.Constants.KeyLength - Internal.Constants.VectorLength];
                Buffer.BlockCopy(resource, Internal.Constants.KeyLength + Internal.Constants.VectorLength, dataBytes, 0, resource.Length - Internal.Constants.KeyLength - Internal.Constants.VectorLength);
                
                return new EmbeddedData
                {
                    Key = Encoding.UTF8.GetString(keyBytes),
                    Vector = Encoding.UTF8.GetString(vectorBytes),
                    Data = dataBytes
                };
            }

            // Null means no manifest resource was found under the formatted name.
            return null;
        }

        /// <summary>
        /// Gets the resource as a string.
        /// </summary>
        /// <param name="resourceName">The resource name.</param>
        public static string GetEmbeddedResource(string resourceName)
        {
            // Without an explicit assembly, the resource is looked up in whichever assembly calls
            // this method, not necessarily in this library.
            return GetEmbeddedResource(resourceName, Assembly.GetCallingAssembly());
        }

        /// <summary>
        /// Gets the resource as an array of byte.
        /// </summary>
        /// <param name="resourceName">The resource name.</param>
        public static byte[] GetEmbeddedResourceAsBytes(string resourceName)
        {
            return GetEmbeddedResourceAsBytes(resourceName, Assembly.GetCallingAssembly());
        }

        /// <summary>
        /// Gets the embedded resource as a string from the specified assembly.
        /// </summary>
        public static string GetEmbeddedResource(string resourceName, Assembly assembly)
        {
            resourceName = FormatResourceName(assembly, resourceName);
            using (var stream = assembly.GetManifestResourceStream(resourceName))
            {
                // A missing resource returns null instead of throwing.
                if (stream == null)
                    return null;
                using (StreamReader reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Gets the manifest resource as an array of byte from the specified assembly.
        /// </summary>
        public static byte[] GetEmbeddedResourceAsBytes(string resourceName, Assembly assembly)
        {
            resourceName = FormatResourceName(assembly, resourceName);
            using (var stream = assembly.GetManifestResourceStream(resourceName))
            {
                if (stream == null)
                    return null;
                byte[] bytes = new byte[stream.Length];
                // A single Read is relied on to fill the whole buffer, sized from stream.Length.
                stream.Read(bytes, 0, bytes.Length);
                return bytes;
            }
        }
        
        private static string FormatResourceName(Assembly assembly, string resourceName)
        {
            // This mirrors how manifest resource names are built. For example,
            // "Data/ElvaRia.Native.dll" becomes the assembly name followed by
            // ".Data.ElvaRia.Native.dll", and spaces become underscores.
            return assembly.GetName().Name + "." + resourceName.Replace(" ", "_").Replace("\\", ".").Replace("/", ".");
        }
    }
}
