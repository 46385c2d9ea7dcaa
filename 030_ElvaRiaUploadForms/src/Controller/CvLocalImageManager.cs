/*
 * Keeps cached images on local disk: one cover per record at BinaryDataDirPath +
 * Cache\Home\CoverImages\CVCI_<id>.jpg and one thumbnail per chapter at CacheDataDirPath +
 * Thumbnails\CVCH_<checksum>.jpg. Each TryTo... method first checks whether the file exists and
 * only then builds it through a new CvImageEditor, judging success by whether the file exists
 * afterwards. Because the paths are concatenated, both base directories must end with a separator.
 * Each path is built twice, once for the check and once for creation, and the two must stay equal.
 */
using System;
using ElvaRiaPackageUtil;
using System.IO;

namespace ElvaRia.Upload.Forms.Controller
{
    class CvLocalImageManager : CvImageManager
    {
        internal override bool TryToCreateCoverImage(object lpVarIdentity, string lpStrImageFilePath)
        {
            bool blHasCreated = false;
            Int32 intRecordId = 0;
            
            try
            {
                // Convert.ToInt32 turns null into 0 and throws for a non-numeric string, which the
                // catch below logs before returning false.
                intRecordId = Convert.ToInt32(lpVarIdentity);

                if (!this.IsLocalCoverImageCreated(intRecordId))
                {
                    blHasCreated = this.CreateLocalCoverImage(intRecordId, lpStrImageFilePath);
                }
                else
                {
                    // An existing file counts as success and is never regenerated, so a changed
                    // source image does not replace a cover until the cached file is removed.
                    return true;
                }


                return blHasCreated;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{B6131768-DE08-48c7-B3AE-4DC522AE43A9}");
                return false;
            }
        }

        private bool IsLocalCoverImageCreated(int intRecordId)
        {
            string strLocalCoverImgFilePath = string.Empty;

            try
            {
                // For record 42 this gives <BinaryDataDirPath>Cache\Home\CoverImages\CVCI_42.jpg.
                strLocalCoverImgFilePath = CvState.BinaryDataDirPath + @"Cache\Home\CoverImages\CVCI_" + intRecordId + ".jpg";


                return File.Exists(strLocalCoverImgFilePath);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{37E8EDEC-5436-44e9-A611-E9F1583F99D7}");
                return false;
            }
        }

        private bool CreateLocalCoverImage(int intRecordId, string lpStrImageFilePath)
        {
            string strLocalCoverImgFilePath = string.Empty;

            try
            {
                strLocalCoverImgFilePath = CvState.BinaryDataDirPath + @"Cache\Home\CoverImages\CVCI_" + intRecordId + ".jpg";


                using (CvImageEditor ctrlImageEditor = new CvImageEditor())
                {
                    // CreateCoverImage logs instead of throwing and deletes any old file first, so
                    // the File.Exists check below is the only sign of success.
                    ctrlImageEditor.CreateCoverImage(lpStrImageFilePath, strLocalCoverImgFilePath);
                }

                return File.Exists(strLocalCoverImgFilePath);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{3492499B-D7A6-486d-9A07-86D0CA7497DA}");
                return false;
            }
        }

        internal override bool TryToCreateThumbnail(object lpVarIdentity, string lpStrSrcVideoFilePath)
        {
            bool blHasCreated = false;
            string strVideoChecksum = null;

            try
            {
                strVideoChecksum = Convert.ToString(lpVarIdentity);

                if (!this.IsLocalThumbnailCreated(strVideoChecksum))
                {
                    blHasCreated = this.CreateLocalThumbnail(strVideoChecksum, lpStrSrcVideoFilePath);
                }
                else
                {
                    // As with covers, an existing thumbnail is reused without regenerating it.
                    return true;
                }

                return blHasCreated;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{DA9EFCBE-C129-44e6-90D7-1592AE87FB88}");
                return false;
            }
        }
        
        private bool IsLocalThumbnailCreated(string lpStrVideoFileChecksum)
        {
            string strLocalThumbnailImgFilePath = string.Empty;

            try
            {
                // A null checksum is reported as already created, so TryToCreateThumbnail returns
                // true without building anything.
                if (lpStrVideoFileChecksum == null) return true;

                // For checksum "abc" this gives <CacheDataDirPath>Thumbnails\CVCH_abc.jpg; it must
                // match the path built in CreateLocalThumbnail.
                strLocalThumbnailImgFilePath = CvState.CacheDataDirPath + @"Thumbnails\CVCH_" + lpStrVideoFileChecksum + ".jpg";

                return File.Exists(strLocalThumbnailImgFilePath);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Error occurred while checking whether the chapter thumbnail has been created or not. Chapter Checksum: {0}", lpStrVideoFileChecksum), "{49D65C72-B35D-4d59-8E26-A2C999214C18}");
                return false;
            }
        }

        private bool CreateLocalThumbnail(string lpStrVideoFileChecksum, string lpStrSrcVideoFilePath)
        {
            bool blHasCreated = false;
            string strLocalThumbnailImgFilePath = string.Empty;

            try
            {
                strLocalThumbnailImgFilePath = CvState.CacheDataDirPath + @"Thumbnails\CVCH_" + lpStrVideoFileChecksum + ".jpg";

                using (CvImageEditor objImgEditor = new CvImageEditor())
                {
                    // Failures inside the editor are logged there and not thrown, so success is
                    // read from the file below.
                    objImgEditor.CreateThumbnailImage(lpStrSrcVideoFilePath, strLocalThumbnailImgFilePath);
                }

                if (!string.IsNullOrEmpty(strLocalThumbnailImgFilePath))
                {
                    blHasCreated = File.Exists(strLocalThumbnailImgFilePath);
                }

                return blHasCreated;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Error occurred while saving chapter thumbnail. Source File: {0}", lpStrSrcVideoFilePath), "{157B078F-0295-4ba2-ADC9-32967B1D51C7}");
                return false;
            }
        }
    }
}
