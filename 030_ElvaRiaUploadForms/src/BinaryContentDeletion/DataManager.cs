/*
 * Saves objects to files and loads them back with DataContractSerializer, using the generic type
 * argument as the contract type. Save and Load must be called with the same type argument for a
 * file to read back.
 */
using System;
using System.IO;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal static class DataManager
    {
        public static void Save<T>(object result, string filePath)
        {
            var serializer = CreateSerializer(typeof(T));
            // FileMode.Create truncates an existing file, so each save replaces the whole entry.
            // FileShare.None keeps other opens out until the write finishes.
            using (FileStream stream = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                serializer.WriteObject(stream, result);
            }
        }

        public static T Load<T>(string filePath)
        {
            var serializer = CreateSerializer(typeof(T));
            // FileMode.Open throws when the file is missing, so callers check File.Exists first or
            // catch. FileShare.ReadWrite lets other handles stay open during the read.
            using (FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                return (T)serializer.ReadObject(stream);
            }
        }

        private static XmlObjectSerializer CreateSerializer(Type type)
        {
            return new DataContractSerializer(type);
        }
    }
}
