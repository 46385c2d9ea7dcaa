using System;
using System.Text.RegularExpressions;
using ElvaRia.Upload.Components.Controller;

namespace CaptureAndConvertUtility
{
    /// <summary>
    /// Analyze the input command from console and direct users to create a correct Capture and Convert Processor
    /// </summary>
    internal class CvCommandAnalyzer
    {
        #region Constants
        /// <summary>
        /// Option names are compared case-insensitively. The value after -cmd must match exactly,
        /// so "image" works and "Image" does not.
        /// </summary>
        private const string PARA_CMD = "-cmd";
        private const string PARA_CMD_VALUE_IMAGE = "image";
        private const string PARA_CMD_IMAGE_METHOD_NAME = "-method";
        private const string PARA_CMD_IMAGE_SRC_FILE = "-src";
        private const string PARA_CMD_IMAGE_DES_FILE = "-des";

        /// <summary>
        /// -src and -des have the same text as the image and upload options. Only the -cmd value
        /// decides which processor reads them.
        /// </summary>
        private const string PARA_CMD_VALUE_VIDEO = "video";
        private const string PARA_CMD_SRC_VIDEO = "-src";
        private const string PARA_CMD_DES_VIDEO = "-des";
        private const string PARA_CMD_VIDEO_PROFILE = "-profile";
        private const string PARA_CMD_PIPE_CHANNEL = "-pipe";
        private const string PARA_CMD_PROFILE_TYPE = "-profiletype";
        private const string PARA_CMD_CONVERSION_STRATEGY = "-conversionstrategy";
        private const string PARA_CMD_PROFILE_VALUE = "-profilevalue";
        private const string PARA_CMD_USER_KBPS = "-kbps";
        private const string PARA_CMD_MP4_PROFILE = "-mp4profile";
        private const string PARA_CMD_H264_ENCODER = "-h264encoder";


        private const string PARA_CMD_VALUE_UPLOAD = "upload";
        private const string PARA_CMD_SRC_FILE = "-src";
        private const string PARA_CMD_SRC_FILE_CHECKSUM = "-checksum";
        private const string PARA_CMD_USER_NAME = "-usr";
        private const string PARA_CMD_PASSWORD = "-pw";
        private const string PARA_CMD_DATA_LOCATION = "-datalocation";

        // used to call external program to do the video conversion work in the library.
        private const string PARA_CMD_VALUE_LIBRARY_VIDEO_CONVERSION = "libraryconversion";
        private const string PARA_CMD_DATABASE_FILE_PATH = "-database";
        private const string PARA_CMD_BINARY_FOLDER_PATH = "-binarydirpath";
        private const string PARA_CMD_ASPECT_RATIO = "-aspectratio";
        private const string PARA_CMD_VIDEO_ID = "-videoid";
        private const string PARA_CMD_FOLDER_ID = "-folderid";
        private const string PARA_CMD_FOLDER_PATH = "-folderpath";
        private const string PARA_CMD_INCLUDE_SUBFOLDER = "-includesubfolder";
        #endregion


        /// <summary>
        /// Stored as given. A null array makes GetProcessor return null, and TrimParameter turns
        /// null elements into empty strings.
        /// </summary>
        private string[] arrArgs = null;


        #region Constructor
        public CvCommandAnalyzer(string[] lpArrArgs)
        {
            this.arrArgs = lpArrArgs;
        }
        #endregion


        #region Public Method
        /// <summary>
        /// Returns the processor for the first -cmd whose value is recognised. It returns null when
        /// there is no such -cmd, or when building the processor throws. Option order does not
        /// matter, because each builder rescans the whole array from index 0. Options placed before
        /// -cmd are therefore read too.
        /// </summary>
        public IProcedureController GetProcessor()
        {
            try
            {
                if (null == this.arrArgs)
                {
                    return null;
                }

                // An unrecognised -cmd value does not end the scan, so a later -cmd can still
                // select a processor.
                for (int i = 0; i < this.arrArgs.Length; i++)
                {
                    string strCommand = null;
                    try
                    {
                        strCommand = this.TrimParameter(this.arrArgs[i]);

                        if (strCommand.Length > 0 &&
                            0 == string.Compare(PARA_CMD, strCommand, true))
                        {
                            // When -cmd is the last argument it has no value. strCommand stays
                            // "-cmd", nothing below matches, and the loop ends.
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                            }

                            // Ordinal, case-sensitive comparison, unlike the option names.
                            if (0 == string.Compare(PARA_CMD_VALUE_IMAGE, strCommand))
                            {
                                return GetVideoImageProcessor();
                            }
                            else if (0 == string.Compare(PARA_CMD_VALUE_VIDEO, strCommand))
                            {
                                return GetVideoConversionProcessor();
                            }
                            else if (0 == string.Compare(PARA_CMD_VALUE_UPLOAD, strCommand))
                            {
                                return GetAuzreUploadProcessor();
                            }
                            else if (0 == string.Compare(PARA_CMD_VALUE_LIBRARY_VIDEO_CONVERSION, strCommand))
                            {
                                return GetLibraryVideoProcessor();
                            }
                        }
                    }
                    catch (System.Threading.ThreadAbortException absExcept)
                    {
                        // Rethrown rather than logged, so an abort never becomes a null result.
                        throw absExcept;
                    }
                    catch (Exception ex)
                    {
                        // A failure while building a processor ends the search with null, and
                        // later -cmd arguments are not tried. This includes a malformed number in
                        // the library options.
                        CvLog.RecordMessage(ex, null, "{5016A149-C986-4362-96EE-AD2FD7B2AB83}");
                        return null;
                    }
                }

                return null;
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{37F7CEB3-DAC6-4756-BB6C-6E8FB5F16F6D}");
                return null;
            }
        }
        #endregion


        #region Private Method
        /// <summary>
        /// Get the Graphic Processor
        /// </summary>
        private Graphic.CvGraphicProcessor GetVideoImageProcessor()
        {
            Graphic.CvGraphicProcessor cvImageProcessor = null;

            try
            {
                cvImageProcessor = new CaptureAndConvertUtility.Graphic.CvGraphicProcessor();

                // Each option takes the next argument as its value and skips past it, so a value
                // that looks like an option name is not read as one. An option at the very end has
                // no value and is ignored. When an option is repeated, the last value wins.
                for (int i = 0; i < this.arrArgs.Length; i++)
                {
                    string strCommand = null;
                    try
                    {
                        strCommand = this.TrimParameter(this.arrArgs[i]);

                        if (0 == string.Compare(PARA_CMD_IMAGE_SRC_FILE, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvImageProcessor.SourceFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_IMAGE_DES_FILE, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvImageProcessor.DestinationImageFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_IMAGE_METHOD_NAME, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvImageProcessor.MethodName = strCommand;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure on one argument is logged and the scan continues, so the other
                        // options are still applied.
                        CvLog.RecordMessage(ex, null, "{44ED80EC-48FA-4f0e-8B8E-019ACB522139}");
                    }
                }

                return cvImageProcessor;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{E141DE12-B142-4655-97BE-91EC674A6E53}");
                return null;
            }
        }

        /// <summary>
        /// Get the Conversion Processor
        /// </summary>
        private CaptureAndConvertUtility.Conversion.CvConversionProcessor GetVideoConversionProcessor()
        {
            Conversion.CvConversionProcessor cvVideoConversionProcessor = null;

            try
            {
                cvVideoConversionProcessor = new CaptureAndConvertUtility.Conversion.CvConversionProcessor();

                // Same scan rules as the image options: the next argument is the value, an option
                // at the end is ignored, and the last repeat wins.
                for (int i = 0; i < this.arrArgs.Length; i++)
                {
                    string strCommand = null;
                    try
                    {
                        strCommand = this.TrimParameter(this.arrArgs[i]);

                        if (0 == string.Compare(PARA_CMD_SRC_VIDEO, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvVideoConversionProcessor.SourceFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_DES_VIDEO, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvVideoConversionProcessor.DestinationFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_VIDEO_PROFILE, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvVideoConversionProcessor.ProfileFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_PIPE_CHANNEL, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvVideoConversionProcessor.NamedPipePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_PROFILE_TYPE, strCommand, true))    // If this parameter is not applied, the network profile mode will be used
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                int iProfileType = 0;
                                // A value that is not an integer leaves ProfileType at its
                                // default, with no error.
                                if (int.TryParse(strCommand, out iProfileType))
                                {
                                    cvVideoConversionProcessor.ProfileType = iProfileType;
                                }
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_USER_KBPS, strCommand, true))    // Optional.  Happens only when Userbitrate is used. (not reply on profile)
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                 strCommand = this.TrimParameter(this.arrArgs[++i]);
                                 int iKbps = 0;
                                 if (int.TryParse(strCommand, out iKbps))
                                 {
                                     cvVideoConversionProcessor.UserVideoBitrateKBPS = iKbps;
                                 }
                             }
                         }
                         else if (0 == string.Compare(PARA_CMD_PROFILE_VALUE, strCommand, true))    // Optional.  Happens only when Profile Type is Flash Media
                         {
                             if (i < this.arrArgs.Length - 1)
                             {
                                 strCommand = this.TrimParameter(this.arrArgs[++i]);
                                 int iProfileValue = 0;
                                 if (int.TryParse(strCommand, out iProfileValue))
                                 {
                                     // The integer is cast without checking that it names a
                                     // Profiles member, so any number is passed on as it is. The
                                     // strategy, MP4 profile and encoder options below do the
                                     // same.
                                     cvVideoConversionProcessor.UserProfileValue = (ElvaRia.Components.ProfileManager.Profiles)iProfileValue;
                                 }
                             }
                        }
                        else if (0 == string.Compare(PARA_CMD_CONVERSION_STRATEGY, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                int iConversionStrategy = 0;
                                if (int.TryParse(strCommand, out iConversionStrategy))
                                {
                                    cvVideoConversionProcessor.UserConversionStrategy = (ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy)iConversionStrategy;
                                }
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_MP4_PROFILE, strCommand, true))    // Optional. Happens only when Profile type is Native Media. If not applied, use auto detection.
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                int iMp4Profile = 0;
                                if (int.TryParse(strCommand, out iMp4Profile))
                                {
                                    cvVideoConversionProcessor.Mp4Profile = (CaptureAndConvert.MP4Profiles)iMp4Profile;
                                }
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_H264_ENCODER, strCommand, true))    // Optional. Happend only when profile type is Native Media.
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                int iH264Encoder = 0;
                                if(int.TryParse(strCommand, out iH264Encoder))
                                {
                                    cvVideoConversionProcessor.H264Encoder = (CaptureAndConvert.H264Encoder)iH264Encoder;
                                }
                            }
                        }
                    }
                    catch (System.Threading.ThreadAbortException absExcept)
                    {
                        throw absExcept;
                    }
                    catch (Exception ex)
                    {
                        CvLog.RecordMessage(ex, null, "{593DA6C4-10BA-41fa-AD1E-10054944862F}");
                    }
                }

                return cvVideoConversionProcessor;
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{EE1C456E-94FD-45ed-89E1-A7EB304FBA2B}");
                return null;
            }
        }

#if OBSOLETE_UPLOADER // builds CvUploadProcessor, left out with it.
        /// <summary>
        /// error=true makes any call to this method a compile error. Upload requests go through
        /// GetAuzreUploadProcessor.
        /// </summary>
        [Obsolete("Use GetAuzreUploadProcessor instead.", true)]
        private CaptureAndConvertUtility.Net.CvUploadProcessor GetUploadProcessor()
        {
            Net.CvUploadProcessor cvUploadProcessor = null;

            try
            {
                cvUploadProcessor = new CaptureAndConvertUtility.Net.CvUploadProcessor();

                for (int i = 0; i < this.arrArgs.Length; i++)
                {
                    string strCommand = null;
                    try
                    {
                        strCommand = this.TrimParameter(this.arrArgs[i]);

                        if (0 == string.Compare(PARA_CMD_SRC_FILE, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvUploadProcessor.SourceFilePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_SRC_FILE_CHECKSUM, strCommand, true))
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvUploadProcessor.FileChecksum = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_PIPE_CHANNEL, strCommand, true))    // For C&C => Editor
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvUploadProcessor.NamedPipePath = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_USER_NAME, strCommand, true))    // For C&C => Editor without any pipe.
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvUploadProcessor.UserName = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_PASSWORD, strCommand, true))    
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                cvUploadProcessor.Password = strCommand;
                            }
                        }
                        else if (0 == string.Compare(PARA_CMD_DATA_LOCATION, strCommand, true))  // For update some data, i.e. for unit test or re-uploading.
                        {
                            if (i < this.arrArgs.Length - 1)
                            {
                                strCommand = this.TrimParameter(this.arrArgs[++i]);
                                int iDataLocation = 0;
                                if(! string.IsNullOrEmpty(strCommand))
                                    int.TryParse(strCommand, out iDataLocation);
                                cvUploadProcessor.DataLocation = (ElvaRia.Upload.Components.Controller.Database.DataLocations)iDataLocation;
                            }
                        }
                    }
                    catch (System.Threading.ThreadAbortException absExcept)
                    {
                        throw absExcept;
                    }
                    catch (Exception ex)
                    {
                        CvLog.RecordMessage(ex, null, "{39CA7DF1-EFFE-4160-BFC4-92C45A7ED05B}");
                    }
                }

                return cvUploadProcessor;
            }
            catch (System.Threading.ThreadAbortException absExcept)
            {
                throw absExcept;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{2F713198-FAFA-4a65-8D2B-7D7F304C5466}");
                return null;
            }
        }
#endif
        /// <summary>
        /// Nothing is caught here. An exception from a property setter reaches GetProcessor, which
        /// logs it and returns null.
        /// </summary>
        private Net.AzureUploadProcessor GetAuzreUploadProcessor()
        {
            Net.AzureUploadProcessor processor = new CaptureAndConvertUtility.Net.AzureUploadProcessor();

            for (int i = 0; i < this.arrArgs.Length; i++)
            {
                string strCommand = null;
                
                strCommand = this.TrimParameter(this.arrArgs[i]);

                if (0 == string.Compare(PARA_CMD_SRC_FILE, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        processor.SourceFilePath = strCommand;
                    }
                }
                else if (0 == string.Compare(PARA_CMD_SRC_FILE_CHECKSUM, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        processor.FileChecksum = strCommand;
                    }
                }
                else if (0 == string.Compare(PARA_CMD_PIPE_CHANNEL, strCommand, true))    // For C&C => Editor
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        processor.NamedPipePath = strCommand;
                    }
                }
                else if (0 == string.Compare(PARA_CMD_USER_NAME, strCommand, true))    // For C&C => Editor without any pipe.
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        processor.UserName = strCommand;
                    }
                }
                else if (0 == string.Compare(PARA_CMD_PASSWORD, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        processor.Password = strCommand;
                    }
                }
                else if (0 == string.Compare(PARA_CMD_DATA_LOCATION, strCommand, true))  // For update some data, i.e. for unit test or re-uploading.
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        strCommand = this.TrimParameter(this.arrArgs[++i]);
                        // Unlike the other numeric options, an empty or non-integer value is not
                        // skipped. iDataLocation stays 0, and DataLocations value 0 is assigned.
                        int iDataLocation = 0;
                        if (!string.IsNullOrEmpty(strCommand))
                            int.TryParse(strCommand, out iDataLocation);
                        processor.DataLocation = (ElvaRia.Upload.Components.Controller.Database.DataLocations)iDataLocation;
                    }
                }
            }

            return processor;
        }

        /// <summary>
        /// Numbers here are parsed with Parse, not TryParse. A malformed -aspectratio, -videoid,
        /// -folderid or -includesubfolder value therefore throws. GetProcessor then logs it and
        /// returns null, so no run starts with partial options.
        /// </summary>
        private Conversion.LibraryVideoProcessor GetLibraryVideoProcessor()
        {
            Conversion.LibraryVideoProcessor processor = new CaptureAndConvertUtility.Conversion.LibraryVideoProcessor();

            for (int i = 0; i < this.arrArgs.Length; i++)
            {
                string strCommand = null;
                
                strCommand = this.TrimParameter(this.arrArgs[i]);

                if (0 == string.Compare(PARA_CMD_DATABASE_FILE_PATH, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        processor.DatbaseFilePath = this.TrimParameter(this.arrArgs[++i]);
                    }
                }
                else if (0 == string.Compare(PARA_CMD_BINARY_FOLDER_PATH, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        processor.BinaryDataPath = this.TrimParameter(this.arrArgs[++i]);
                    }
                }
                else if (0 == string.Compare(PARA_CMD_VIDEO_PROFILE, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        processor.ProfileFilePath = this.TrimParameter(this.arrArgs[++i]);
                    }
                }
                else if (0 == string.Compare(PARA_CMD_ASPECT_RATIO, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        // Parsed with the current culture's decimal separator.
                        processor.AspectRatio = double.Parse(this.TrimParameter(this.arrArgs[++i]), System.Globalization.NumberStyles.Float);
                    }
                }
                else if (0 == string.Compare(PARA_CMD_VIDEO_ID, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        // The value is a comma-separated list and empty entries are dropped, so
                        // "3,,7," adds 3 and 7. IDs are added to whatever VideoIds already holds,
                        // so a repeated -videoid appends rather than replaces.
                        char[] splitChar = { ','};
                        foreach (string videoId in this.TrimParameter(this.arrArgs[++i]).Split(splitChar, StringSplitOptions.RemoveEmptyEntries))
                        {
                            processor.VideoIds.Add(int.Parse(videoId));
                        }
                    }
                }
                else if (0 == string.Compare(PARA_CMD_FOLDER_ID, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        processor.FolderId = int.Parse(this.TrimParameter(this.arrArgs[++i]));
                    }
                }
                else if (0 == string.Compare(PARA_CMD_FOLDER_PATH, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        processor.FolderPath = this.TrimParameter(this.arrArgs[++i]);
                    }
                }
                else if (0 == string.Compare(PARA_CMD_INCLUDE_SUBFOLDER, strCommand, true))
                {
                    if (i < this.arrArgs.Length - 1)
                    {
                        // Read as an integer, not as a true/false word.
                        processor.IncludingSubfolders = int.Parse(this.TrimParameter(this.arrArgs[++i]));
                    }
                }
            }

            return processor;
        }

        /// <summary>
        /// Never returns null, so the string.Compare calls always get a real string. Only leading
        /// and trailing quotes and spaces are removed; inner ones stay. For example, "\" C:\Program
        /// Files\x \"" becomes "C:\Program Files\x".
        /// </summary>
        private string TrimParameter(string lpStrPara)
        {
            char[] arrChar = { '"', ' ' };

            // Make sure null reference will be processed. Return Empty String.
            if (null == lpStrPara)
            {
                return string.Empty;
            }

            // To prevent the path like "C:\Program Files\Windows MediaPlayer\xyz"
            // is combined with the quotation mark '"'.
            // Remove all of quotation marks and spaces in the string.
            lpStrPara = lpStrPara.Trim(arrChar);

            return lpStrPara;
        }
        #endregion
    }
}
