using System;
using System.IO;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Web;
using System.Linq;

namespace CaptureAndConvertUtility
{
    /// <summary>
    /// The class is used to handle some repeating file operation.
    /// </summary>
    internal class CvFileController : IDisposable
    {
        #region Fields
        private bool disposed;
        #endregion


        #region Constructor
        public CvFileController()
        {
            this.disposed = false;
        }
        #endregion


        #region Destructor
        ~CvFileController()
        {
            this.Dispose(false);
        }
        #endregion


        #region IDisposable Members
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
        

        #region Dispose method
        /// <summary>
        /// Only records the flag. This class holds no resources, and its public helpers are all
        /// static.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            this.disposed = true;
        }
        #endregion


        #region Public Method
        /// <summary>
        /// This method is used to create a directory if not exists. 
        /// </summary>
        /// <param name="lpStrDesDirPath">indicate the desitnation directory path.</param>
        public static void CreateDirectoryIfNotExists(string lpStrDesDirPath)
        {
            // Null or empty paths and existing directories are ignored. Errors are logged and
            // never thrown, so a caller cannot tell whether creation failed.
            try
            {
                if(string.IsNullOrEmpty(lpStrDesDirPath)
                    || Directory.Exists(lpStrDesDirPath))
                {
                    return;
                }
                
                Directory.CreateDirectory(lpStrDesDirPath);                
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{24E162CD-E46B-4200-91FB-1865E7EAA53A}");
            }
        }
        
        public static void DeleteDirectoryIfExists(string lpStrSrcDirPath, bool recursive)
        {
            try
            {
                if (string.IsNullOrEmpty(lpStrSrcDirPath)
                    || ! Directory.Exists(lpStrSrcDirPath))
                {
                    return;
                }

                // With recursive false, a non-empty directory throws. That error is logged, not
                // thrown.
                Directory.Delete(lpStrSrcDirPath, recursive);
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{25327A36-154E-4642-B508-DFB572B4F4E8}");
            }
        }
        
        /// <summary>
        /// This method is used to delete the specific file.. 
        /// </summary>
        /// <param name="lpStrFilePath">indicate the source file path.</param>
        public static void DeleteFileIfExists(string lpStrFilePath)
        {
            try
            {
                if (string.IsNullOrEmpty(lpStrFilePath)
                    || ! File.Exists(lpStrFilePath))
                {
                    return;
                }

                // Delete the read only file
                if (null != lpStrFilePath)
                {
                    try
                    {
                        // Attributes are cleared first because File.Delete refuses read-only
                        // files. If clearing them fails, the failure is logged and the delete is
                        // still attempted.
                        File.SetAttributes(lpStrFilePath, FileAttributes.Normal);
                    }
                    catch (System.Threading.ThreadAbortException absExcept)
                    {
                        throw absExcept;
                    }
                    catch (Exception ex)
                    {
                        CvLog.RecordMessage(ex, null, "{4BD866EA-4F0D-4844-A404-B404193CF5FB}");
                    }
                }
                            
                // Delete the source file
                try
                {
                    File.Delete(lpStrFilePath);
                }
                catch (System.Threading.ThreadAbortException absExcept)
                {
                    throw absExcept;
                }
                catch (Exception ex)
                {
                    CvLog.RecordMessage(ex, null, "{3D6D0B9B-6AAF-4e35-B4ED-B0246087B6C3}");
                }
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{04410E8E-5105-42f4-A845-9B51BBA513B3}");
            }
        }

        public static void ClearTempData()
        {
            try
            {
                #region Clear ElvaRiaUtil temp data.
                // Each folder has its own try, so a failure on the first folder does not skip the
                // second. GetFiles on a missing folder throws, and that is silently absorbed here.
                try
                {
                    // The size limit sits at the top of the long range, so in practice no file
                    // exceeds it and only the age test selects files.
                    long expiryFileSize = long.MaxValue - 1;
                    // Files not written in the last three hours count as expired. The upload
                    // service folder below uses two hours.
                    DateTime expiryDate = DateTime.Now.AddHours(-3);
                    // Trimming and then appending the separator leaves exactly one separator,
                    // whichever form GetTempPath returns. The pattern is unanchored, so any name
                    // containing a letter, digit, underscore or whitespace matches.
                    ClearFolder(Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar + @"ElvaRia\ElvaRiaUtil\", @"[\w\s]+", expiryDate, expiryFileSize, true, true);
                }
                catch (System.Threading.ThreadAbortException absExcept)
                {
                    throw absExcept;
                }
                catch { }
                #endregion
                

                #region Clear Upload Service temp data.
                try
                {
                    long expiryFileSize = long.MaxValue - 1;
                    DateTime cacheExpiryDate = DateTime.Now.AddHours(-2);
                    ClearFolder(Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar + CacConstants.HOME_SERVICE_WORKING_DIR, @"[\w\s]+", cacheExpiryDate, expiryFileSize, true, true);
                }
                catch (System.Threading.ThreadAbortException absExcept)
                {
                    throw absExcept;
                }
                catch { } 
                #endregion
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, "Error occurred while clearing data in all of the temp folders.", "{1D7B96E3-AEAB-40bf-A88F-FF57128612CC}");
            }
        }

        /// <summary>
        /// Clear a target folder and everything inside..
        /// </summary>
        /// <param name="lpStrSrcPath">File name of the target folder.</param>
        private static void ClearFolder(string lpStrSrcPath)
        {
            DirectoryInfo dirInfo = null;

            try
            {
                // Check the parameter
                if (string.IsNullOrEmpty(lpStrSrcPath)
                    || ! Directory.Exists(lpStrSrcPath))
                {
                    return;
                }

                // Analyze the source path and build the DirectoryInfo..
                dirInfo = new DirectoryInfo(lpStrSrcPath);
            
                // Delete all of the files in the folder first.
                foreach (FileInfo fileInfo in dirInfo.GetFiles())
                {
                    // Goes through DeleteFileIfExists so that read-only files are removed and each
                    // failure is logged separately.
                    DeleteFileIfExists(fileInfo.FullName);
                }
             
                // Clear each sub folder..
                foreach (DirectoryInfo srcDirInfo in dirInfo.GetDirectories())
                {
                    // For each sub folder, it may need to clear recursively.
                    ClearFolder(srcDirInfo.FullName);
                }

                // In the end, it's time to remove the folder.
                DeleteDirectoryIfExists(lpStrSrcPath, true);
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, string.Format("Error occurred while cleaning up folder. Path: {0}", lpStrSrcPath), "{F3F2DDAF-41C1-4749-83DC-7C963B7AB31E}");
            }
        }

        /// <summary>
        /// Clear files in target folder under target expiryDate or larger than target maxFileSize..
        /// </summary>
        /// <param name="targetDirPath">Target Folder File path.</param>
        /// <param name="filePattern">pattern to describe file you want whose format is regular syntax such like [\w+\s]+ to describe any charcater</param>
        /// <param name="expiryDate">date to define what's expired</param>
        /// <param name="maxFileSize">file bigger than this size will be considered as expired.</param>
        /// <param name="recursively">whether do the check recursively</param>
        private static void ClearFolder(string targetDirPath, string filePattern, DateTime expiryDate, long maxFileSize, bool recursively, bool removeEmptyFolder)
        {
            // The folder must exist, because GetFiles throws otherwise and the caller's catch
            // absorbs it.
            DirectoryInfo dirInfo = new DirectoryInfo(targetDirPath);
            // A file is deleted if its name matches and it is either older than expiryDate or
            // larger than maxFileSize bytes. LastWriteTime is local time, like expiryDate.
            Regex regExp = new Regex(filePattern);

            // Check all of the files anyway...
            foreach (FileInfo file in dirInfo.GetFiles().Where(targetFileInfo => regExp.IsMatch(targetFileInfo.Name) && (targetFileInfo.LastWriteTime < expiryDate || targetFileInfo.Length > maxFileSize)))
            {
                try
                {
                    // A failed delete, such as a locked file, is swallowed so that the remaining
                    // files are still tried.
                    file.Delete();
                }
                catch { }
            }

            if (recursively)
            {
                // Do it recurisvely.
                foreach (DirectoryInfo eachSubDirInfo in dirInfo.GetDirectories())
                {
                    // Subfolders are handled before the empty check below. A tree emptied from the
                    // bottom up is therefore removed in one pass, including targetDirPath itself.
                    ClearFolder(eachSubDirInfo.FullName, filePattern, expiryDate, maxFileSize, recursively, removeEmptyFolder);
                }
            }

            // Delete folder if it's empty...
            if (removeEmptyFolder)
            {
                try
                {
                    if (dirInfo.GetDirectories().Length == 0 && dirInfo.GetFiles().Length == 0)
                    {
                        // Non-recursive delete. The check above limits it to an empty folder, and
                        // an error from a folder refilled in between is swallowed.
                        dirInfo.Delete();
                    }
                }
                catch { }
            }
        }
        #endregion
    }
}
