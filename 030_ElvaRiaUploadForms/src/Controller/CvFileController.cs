/*
 * Static file helpers that log failures instead of throwing. One creates a directory when it is
 * absent; the other clears a file's attributes and deletes it when present. The cache cleaning and
 * image creation code call the delete helper and carry on after an individual file problem.
 */
using System;
using System.Threading;
using ElvaRiaPackageUtil;
using System.IO;
using System.Windows.Forms;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    
    class CvFileController
    {
        internal static void CreateDirectoryIfNotExists(string lpStrDesDirPath)
        {
            try
            {
                // Both checks throw inside the try, so a null or blank path ends up logged by the
                // catch below rather than reaching the caller.
                if(lpStrDesDirPath == null) throw new NullReferenceException("Destination directory path is empty.");
                if(lpStrDesDirPath.Trim().Length == 0) throw new Exception("Destination directory has no value.");

                if(!Directory.Exists(lpStrDesDirPath))
                {
                    Directory.CreateDirectory(lpStrDesDirPath);
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null ,"{24E162CD-E46B-4200-91FB-1865E7EAA53A}");
            }
        }

        internal static void DeleteFileIfExists(string lpStrFilePath)
        {
            try
            {
                // Null or empty paths are treated as nothing to delete, which lets callers pass
                // optional paths without checking them.
                if (string.IsNullOrEmpty(lpStrFilePath)) return;

                if (File.Exists(lpStrFilePath))
                {
                    try
                    {
                        // Attributes are reset first because File.Delete refuses read-only files;
                        // if this step fails it is logged and the delete is still attempted.
                        File.SetAttributes(lpStrFilePath, FileAttributes.Normal);
                    }
                    catch (ThreadAbortException ex)
                    {
                        throw ex;
                    }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, null, "{4BD866EA-4F0D-4844-A404-B404193CF5FB}");
                    }

                    try
                    {
                        File.Delete(lpStrFilePath);
                    }
                    catch (ThreadAbortException ex)
                    {
                        throw ex;
                    }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, null, "{3D6D0B9B-6AAF-4e35-B4ED-B0246087B6C3}");
                    }
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{04410E8E-5105-42f4-A845-9B51BBA513B3}");
            }
        }
    }
}
