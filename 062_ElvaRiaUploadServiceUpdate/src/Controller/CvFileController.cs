/*
 * Static helpers for the local cache: they create and remove directories and files, create an XML
 * file that holds only a declaration and a namespaced root, and load an XML file along with a
 * namespace manager whose prefix is bound to the root's namespace. The cache writers call
 * CreateXmlDocumentIfNotExists before TryLoadingXmlDocument, so a missing or empty file becomes a
 * bare root before it is edited; the readers only load. The catch-all blocks drop failures, and
 * except in DeleteDirectoryIfExists they rethrow a ThreadAbortException first.
 */
using System;
using System.IO;
using System.Xml;
using System.Threading;

namespace ElvaRia.Upload.Service.Update.Controller
{
    // Provide static functions to control files and directories
    internal class CvFileController
    {
        #region Directory Control

        // Create a folder if it doesn't exist
        public static void CreateDirectoryIfNotExists(string lpStrDesDirPath)
        {
            // Any exception raised here is caught by the bare catch below, including the two
            // thrown for a null or blank path, so callers get no signal and cannot assume the
            // directory now exists.
            try
            {
                if (lpStrDesDirPath == null)
                {
                    throw new NullReferenceException("Destination directory path is empty.");
                }

                if (lpStrDesDirPath.Trim().Length == 0)
                {
                    throw new Exception("Destination directory has no value.");
                }

                if (!Directory.Exists(lpStrDesDirPath))
                {
                    Directory.CreateDirectory(lpStrDesDirPath);
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch
            { }
        }

        // Delete a directory if it exists
        public static void DeleteDirectoryIfExists(string targetDirPath)
        {
            // A null or empty path does nothing. The GetFiles and GetDirectories calls in the
            // loops below sit outside any try, so their exceptions reach the caller.
            if (string.IsNullOrEmpty(targetDirPath))
            {
                return;
            }

            if (Directory.Exists(targetDirPath))
            {
                DirectoryInfo targetDir = new DirectoryInfo(targetDirPath);
                // The walk is depth first: files go first, then each subdirectory through this
                // same method, and only then the directory itself.
                foreach (FileInfo file in targetDir.GetFiles())
                {
                    DeleteFileIfExists(file.FullName);
                }

                foreach (DirectoryInfo dir in targetDir.GetDirectories())
                {
                    DeleteDirectoryIfExists(dir.FullName);
                }

                try
                {
                    // Listing again confirms that every child is gone. If a locked file survived,
                    // this directory and every ancestor above it stay in place without an error.
                    if (targetDir.GetFiles().Length == 0 && targetDir.GetDirectories().Length == 0)
                    {
                        targetDir.Delete();
                    }
                }
                catch
                { }
            }
        }

        #endregion

        #region File Control

        // Delete a file if it exists
        public static void DeleteFileIfExists(string lpStrFilePath)
        {
            try
            {
                if (string.IsNullOrEmpty(lpStrFilePath))
                {
                    return;
                }

                if (File.Exists(lpStrFilePath))
                {
                    try
                    {
                        // Resetting attributes to Normal clears ReadOnly, which would otherwise
                        // make File.Delete fail. A failure here is ignored and the delete is still
                        // tried.
                        File.SetAttributes(lpStrFilePath, FileAttributes.Normal);
                    }
                    catch (ThreadAbortException ex)
                    {
                        throw ex;
                    }
                    catch
                    { }

                    try
                    {
                        // A failed delete is swallowed, so the file may still exist after the call
                        // returns.
                        File.Delete(lpStrFilePath);
                    }
                    catch (ThreadAbortException ex)
                    {
                        throw ex;
                    }
                    catch
                    { }
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch
            { }
        }

        // Create xml if it doesn't exist
        public static void CreateXmlDocumentIfNotExists(string rootName, string namespaceName, string desXmlFilePath)
        {
            // The file is rewritten only when it is missing or zero bytes long. A non-empty file
            // is left untouched even if it is not valid XML.
            FileInfo file = new FileInfo(desXmlFilePath);
            // If the directory cannot be created, that error is swallowed there and surfaces from
            // Save instead.
            CreateDirectoryIfNotExists(file.DirectoryName);
            if (!file.Exists || file.Length == 0)
            {
                XmlDocument xmlDoc = new XmlDocument();
                XmlDeclaration xmldecl = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "yes");
                xmlDoc.AppendChild(xmldecl);
                XmlElement rootElement = xmlDoc.CreateElement(rootName, namespaceName);
                // The root is created in the given namespace and the matching xmlns attribute is
                // set, so the saved file carries it as the default namespace.
                rootElement.SetAttribute("xmlns", namespaceName);
                xmlDoc.AppendChild(rootElement);
                xmlDoc.Save(desXmlFilePath);
            }
        }

        // Try loading xml
        public static bool TryLoadingXmlDocument(string srcXmlFilePath, out XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            prefix = null;
            xmlDoc = null;
            nsMgr = null;

            // For an empty path or a missing file, the method returns false with all three outputs
            // null.
            if (!string.IsNullOrEmpty(srcXmlFilePath) && File.Exists(srcXmlFilePath))
            {
                try
                {
                    using (FileStream fileStream = new FileStream(srcXmlFilePath, FileMode.Open, FileAccess.Read))
                    {
                        using (XmlTextReader xmlReader = new XmlTextReader(fileStream))
                        {
                            // With both resolvers null, DTDs or external entities named in the
                            // file are not fetched while parsing.
                            xmlReader.XmlResolver = null;
                            xmlDoc = new XmlDocument();
                            xmlDoc.XmlResolver = null;
                            xmlDoc.Load(xmlReader);
                        }
                    }

                    // In XPath 1.0 an unprefixed name matches only elements in no namespace.
                    // Callers therefore use this fixed prefix, bound to the root's own namespace,
                    // on every step, e.g. "/cv:CvLibraryData/cv:CvLibraryRecord".
                    prefix = "cv";
                    nsMgr = new XmlNamespaceManager(xmlDoc.NameTable);
                    nsMgr.AddNamespace(prefix, xmlDoc.DocumentElement.NamespaceURI);
                    return true;
                }
                catch (ThreadAbortException ex)
                {
                    throw ex;
                }
                catch
                { xmlDoc = null; }
            }

            // After any failure xmlDoc is null. The callers in this code test xmlDoc rather than
            // this return value.
            return false;
        }

        #endregion
    }
}
