/*
 * Writes a file whose first 32 bytes are the key, whose next 16 are the vector and whose remainder
 * is the data, the layout that ResourceHelper.GetEmbeddedData splits apart. Missing parent
 * directories are created first.
 */
using System;
using System.IO;
using System.Text;

using ElvaRia.LocalCache.Resources.Internal;

namespace ElvaRia.LocalCache.Resources.Helper
{
    public static class FileHelper
    {
        /// <summary>
        /// Writes the key, the initialisation vector and the data to a file in the embedded resource layout.
        /// </summary>
        public static void WriteToFile(string fileName, byte[] data, string key, string vector)
        {
            string directory = Path.GetDirectoryName(fileName);
            if (!string.IsNullOrWhiteSpace(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }

            using (FileStream fs = new FileStream(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None))
            {
                // OpenOrCreate keeps old content, so the length is set to exactly 32 + 16 + data
                // length. With 100 data bytes the file becomes 148 bytes, and any longer earlier
                // content is cut off.
                fs.SetLength(Constants.KeyLength + Constants.VectorLength + data.Length);
                fs.Seek(0, SeekOrigin.Begin);
                byte[] keyByte = Encoding.UTF8.GetBytes(key);
                // This checks the UTF-8 byte count, so the key must be 32 single-byte characters.
                if (keyByte.Length != Constants.KeyLength)
                {
                    throw new ArgumentException($"{nameof(key)} does not match the predefined length.");
                }
                fs.Write(keyByte, 0, Constants.KeyLength);
                byte[] vectorByte = Encoding.UTF8.GetBytes(vector);
                if (vectorByte.Length != Constants.VectorLength)
                {
                    throw new ArgumentException($"{nameof(vector)} does not match the predefined length.");
                }
                fs.Write(vectorByte, 0, Constants.VectorLength);
                fs.Write(data, 0, data.Length);
            }
        }
    }
}
