/*
 * Static helpers for file-system and XML work: creating a directory, deleting a file after
 * clearing its attributes, loading an XML document with external resolution turned off, writing
 * bytes or text over a file, and running an action while holding a MutexAccessToken. The directory
 * and delete helpers log and swallow their errors, while the load, write and lock helpers let
 * exceptions reach the caller. GetXmlDocument goes through PerformAction when it is given a token,
 * so the read is serialized with other holders of the same token.
 */
namespace ElvaRia.Upload.Components.Controller
{
    using System;
    using System.IO;
    using System.Threading;
    using System.Xml;
    using ElvaRiaPackageUtil;
    using Data;

    internal class CvFileController
    {
        #region Function

        /// <summary>
        /// Creates the directory, including missing parent directories, when it does not exist. A
        /// null, empty or whitespace path raises an exception that is caught and logged here, so
        /// the caller sees no error.
        /// </summary>
        public static void CreateDirectoryIfNotExists(string dirPath)
        {
            try
            {
                if (dirPath == null)
                {
                    throw new NullReferenceException("Destination directory path is empty.");
                }
                else
                {
                    if (dirPath.Trim().Length == 0)
                    {
                        throw new Exception("Destination directory has no value.");
                    }

                    if (!Directory.Exists(dirPath))
                    {
                        Directory.CreateDirectory(dirPath);
                    }
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{24E162CD-E46B-4200-91FB-1865E7EAA53A}");
            }
        }

        /// <summary>
        /// A null or empty path returns at once. Attributes are reset to Normal first so that a
        /// read-only file can be deleted. Each step logs its own failure, so a failed attribute
        /// change still lets the delete be tried.
        /// </summary>
        public static void DeleteFileIfExists(string filePath)
        {
            try
            {
                if (string.IsNullOrEmpty(filePath))
                {
                    return;
                }

                if (File.Exists(filePath))
                {
                    try
                    {
                        File.SetAttributes(filePath, FileAttributes.Normal);
                    }
                    catch (ThreadAbortException eT)
                    {
                        throw eT;
                    }
                    catch (Exception e)
                    {
                        CvLogger.RecordMessage(e, null, "{4BD866EA-4F0D-4844-A404-B404193CF5FB}");
                    }

                    try
                    {
                        File.Delete(filePath);
                    }
                    catch (ThreadAbortException eT)
                    {
                        throw eT;
                    }
                    catch (Exception e)
                    {
                        CvLogger.RecordMessage(e, null, "{3D6D0B9B-6AAF-4e35-B4ED-B0246087B6C3}");
                    }
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{04410E8E-5105-42f4-A845-9B51BBA513B3}");
            }
        }

        public static XmlDocument GetXmlDocument(string filePath, MutexAccessToken accessToken)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // A null resolver stops external DTDs and entities from being fetched while the
            // document loads.
            xmlDoc.XmlResolver = null;

            if (accessToken != null)
            {
                // With a token, the load is done by path inside PerformAction while the token's
                // mutex is held.
                PerformAction(xmlDoc.Load, filePath, accessToken);
            }
            else
            {
                // Without a token, the file is opened for reading with ReadWrite sharing, so it
                // can be read while another handle has it open for writing.
                using (FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    using (XmlTextReader xReader = new XmlTextReader(fs))
                    {
                        xReader.XmlResolver = null;
                        xmlDoc.Load(xReader);
                    }
                }
            }

            return xmlDoc;
        }

        /// <summary>
        /// FileMode.Create truncates an existing file or creates a new one. A null content throws
        /// when its Length is read.
        /// </summary>
        public static void WriteContentToFile(string filePath, byte[] content)
        {
            using (FileStream fStream = new FileStream(filePath, FileMode.Create))
            {
                fStream.Write(content, 0, content.Length);
            }
        }

        /// <summary>
        /// Writes the string using StreamWriter's default UTF-8 encoding and replaces any existing
        /// file.
        /// </summary>
        public static void WriteContentToFile(string filePath, string content)
        {
            using (FileStream fStream = new FileStream(filePath, FileMode.Create))
            {
                using (StreamWriter writer = new StreamWriter(fStream))
                {
                    writer.Write(content);
                }
            }
        }

        /// <summary>
        /// Runs accessMethod(para) while holding the token's mutex. If WaitOne returns false, the
        /// action still runs when IgnoreTimeout is set; otherwise an exception naming the method
        /// and the parameter is thrown. The finally releases the mutex only when WaitOne actually
        /// acquired it.
        /// </summary>
        public static void PerformAction<T>(Action<T> accessMethod, T para, MutexAccessToken accessToken)
        {
            bool blExclusive = false;

            try
            {
                blExclusive = accessToken.WaitOne();

                if (blExclusive || accessToken.IgnoreTimeout)
                {
                    accessMethod(para);
                }
                else
                {
                    throw new Exception(string.Format("Cannot require access token to perform {0}. Para: {1}", accessMethod.Method.Name, para));
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (blExclusive)
                {
                    accessToken.ReleaseMutex();
                }
            }
        }

        #endregion
    }
}
