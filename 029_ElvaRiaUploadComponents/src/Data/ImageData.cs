/*
 * Writes the audio cover image embedded in this assembly to a file path the caller chooses.
 */
using System;
using System.IO;
using System.Reflection;

using ElvaRiaPackageUtil;
using static ElvaRiaPackageUtil.ClkPackage;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Data
{
    public class ImageData
    {
        private const string DEFAULT_AUDIO_COVER_IMAGE_RESOURCE_NAME = "ElvaRia.Upload.Components.Resources.Images.DefaultAudioCoverImage.jpg";

        #region Functions


        /// <summary>
        /// Creates or overwrites the file at tempFilePath. The resource is fetched before the file
        /// is opened, so a missing resource (null stream) still leaves an empty file, and that
        /// failure, like any other, is only logged.
        /// </summary>
        public static void LoadAudioDefaultCoverImage(string tempFilePath)
        {
            try
            {
                Stream fs = GetResourceStream(DEFAULT_AUDIO_COVER_IMAGE_RESOURCE_NAME);

                using (FileStream fso = new FileStream(tempFilePath, FileMode.Create, FileAccess.Write))
                {
                    fs.CopyTo(fso);
                }
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, @"An error occurred while loading the default audio cover image.", @"{C1281BA6-3696-42AE-8DFD-91FB332A48A0}");
            }
        }

        /// <summary>
        /// GetManifestResourceStream returns null when no resource has this exact, case-sensitive
        /// name.
        /// </summary>
        private static Stream GetResourceStream(string url)
        {
            return Assembly.GetExecutingAssembly().GetManifestResourceStream(url);
        }

        #endregion
    }

}
