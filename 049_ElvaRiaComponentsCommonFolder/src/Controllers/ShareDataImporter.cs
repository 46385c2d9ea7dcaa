using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using ElvaRia.Components.CommonFolder.Models;
using ElvaRia.IO;
using ElvaRiaPackageUtil;
using CLK = ElvaRia.Components.CommonFolder.CLK;
using CLKChapter = ElvaRia.Components.CommonFolder.CLKChapter;
using CLKFileItem = ElvaRia.Components.CommonFolder.CLKFileItem;
using static ElvaRia.Upload.Components.IServiceProviderExtension;

namespace ElvaRia.Components.CommonFolder.Controllers
{
    /// <summary>
    /// Imports a share data to the proper paths in the specified context.
    /// </summary>
    public class ShareDataImporter : IDisposable, IServiceProvider
    {
        /// <summary>
        /// cal, crypto and services belong to this instance and are released together in Dispose.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;
        private readonly CvCalculator cal;
        private readonly CvCrypto crypto;


        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Each member is released in its own try so one failure does not stop the rest. The
            // flag makes repeated calls do nothing.
            if (!disposed)
            {
                try { cal.Dispose(); }
                catch { }

                try { crypto.Dispose(); }
                catch { }

                try { services.Dispose(); }
                catch { }

                disposed = true;
            }
        }

        #endregion IDisposable

        #region IServiceProvider

        /// <summary>
        /// Retrieves the service object for the specified type.
        /// </summary>
        /// <param name="serviceType">An object that specifies the type of service object to retrieve.</param>
        /// <returns>
        /// An object that implements the requested service, or null if the service cannot be found.
        /// </returns>
        public object GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            // Null only when no container was created.
            return null;
        }

        #endregion IServiceProvider

        /// <summary>
        /// Initializes a new instance of the <see cref="ShareDataImporter"/> class.
        /// </summary>
        private ShareDataImporter()
        {
            services = null;

            cal = new CvCalculator();
            crypto = new CvCrypto();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ShareDataImporter"/> class.
        /// </summary>
        /// <param name="parentProvider">Parent service container.</param>
        public ShareDataImporter(IServiceProvider parentProvider)
            : this()
        {
            // Lookups not found in this container fall through to parentProvider.
            services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Releases unmanaged resources and performs other cleanup operations before
        /// the <see cref="ShareDataImporter"/> is reclaimed by garbage collection.
        /// </summary>
        ~ShareDataImporter()
        {
            // Do not re-create Dispose clean-up code here.
            // Calling Dispose(false) is optimal in terms of
            // readability and maintainability.
            Dispose(false);
        }

        /// <summary>
        /// Gets the valid name for the specified file name.
        /// </summary>
        /// <param name="originalFileName">The original name of the file without its directory.</param>
        /// <returns>The file name converted to a valid name.</returns>
        public static string GetFileName(string originalFileName)
        {
            if (string.IsNullOrWhiteSpace(originalFileName))
                throw new Exception("Original file name string cannot be empty.");

            // Converts the file name to a valid character.
            string fileName = originalFileName;

            char[] invalidChars = Path.GetInvalidFileNameChars();
            for (int i = 0; i < invalidChars.Length; i++)
            {
                fileName = fileName.Replace(invalidChars[i].ToString(), "");
            }

            // Throws when nothing usable is left, e.g. for a name made only of invalid characters.
            // Otherwise "a:b?" becomes "ab".
            if (string.IsNullOrWhiteSpace(fileName))
                throw new Exception(string.Format(
                    "The file name '{0}' contains invalid file name characters.",
                    originalFileName
                    ));

            // Returns the final file name.
            return fileName;
        }

        /// <summary>
        /// Gets the valid name for the specified folder name.
        /// </summary>
        /// <param name="originalFolderName">The original name of the folder without its path.</param>
        /// <returns>The folder name converted to a valid name.</returns>
        public static string GetFolderName(string originalFolderName)
        {
            if (string.IsNullOrWhiteSpace(originalFolderName))
                throw new Exception("Original folder name string cannot be empty.");

            // Converts the folder name to a valid character.
            string folderName = originalFolderName;

            char[] invalidChars = Path.GetInvalidPathChars();
            for (int i = 0; i < invalidChars.Length; i++)
            {
                folderName = folderName.Replace(invalidChars[i].ToString(), "");
            }

            if (string.IsNullOrWhiteSpace(folderName))
                throw new Exception(string.Format(
                    "The working folder '{0}' contains invalid path characters.",
                    originalFolderName
                    ));

            // Returns the final folder name.
            return folderName;
        }

        /// <summary>
        /// Copies the detailed package to the share directory.
        /// </summary>
        /// <param name="context">The import context used for copying the package to the share directory.</param>
        /// <returns>Returns the absolute path of the video package files in the shared directory.</returns>
        public string CopyPackageToShare(ImportContext context)
        {
            #region Validate Parameters

            if (context == null)
                throw new Exception("Copy context cannot be null");

            ClkPackage package = context.Package;
            string binaryDirPath = context.BinaryDirPath;
            string dirName = context.ShareFolderName;
            string baseName = context.BaseName;
            long localRefFactor = context.LocalRefFactor;
            int totalSeconds = 0;

            if (package == null)
                throw new Exception("Package cannot be null.");

            if (string.IsNullOrEmpty(package.Title))
                throw new Exception(string.Format(
                    "Package data is corrupted. {0}", package.Title
                    ));

            if (string.IsNullOrEmpty(binaryDirPath))
                throw new Exception("Binary directory path cannot be empty.");

            if (string.IsNullOrEmpty(dirName))
                throw new Exception("Share folder name cannot be empty.");

            string folderName = GetFolderName(dirName);
            // The name must already be valid, meaning cleaning it must change nothing.
            // GetFolderName removes only path-invalid characters, so '\' and ':' pass; GetFileName
            // below is stricter.
            if (dirName != folderName)
                throw new Exception("Share folder name is not valid.");

            if (string.IsNullOrEmpty(baseName))
                throw new Exception("Base name cannot be empty.");

            string fileName = GetFileName(baseName);
            if (baseName != fileName)
                throw new Exception("Base name is not valid.");

            #endregion Validate Parameters


            //Gets displayer for this shared package operation.
            IDisplayer displayer = this.GetService<IDisplayer>();
            if (displayer == null)
                displayer = new EmptyDisplayer();

            //Initializes variables for displayer's information.
            double copiedSize = 0;
            double totalSize = GetApproximateSize(package);

            // This check runs before any folder is created, so cancelling here leaves nothing on
            // disk. Later checks run after the folders exist.
            if (displayer.Status == DisplayStatus.Canceled)
            {
                throw new OperationCanceledException();
            }
            displayer.Progress = copiedSize / totalSize;


            //Creates a directory for this video package.
            //Example) c:\Public\Teacher\media\Shared\{Directory Name}\
            string baseDirPath = LongPath.Combine(
                binaryDirPath,
                "Shared",
                dirName
                );
            CvTempFileController.CreateDirectoryIfNotExists(baseDirPath);


            //Gets unused files name in the base directory to prevent file duplication.
            string uniqueFolderName = GetUniqueFolderName(baseName, baseDirPath);
            // The folder and the metadata file "{uniqueFolderName}.xml" beside it share this name,
            // which is why GetUniqueFolderName checks both.
            string relevantDirPath = Path.Combine(baseDirPath, uniqueFolderName);
            if (!Directory.Exists(relevantDirPath))
                Directory.CreateDirectory(relevantDirPath);


            //Creates a package xml file in the base directory.
            //Example) c:\Public\Teacher\media\Shared\{Directory Name}\{Video Name}.xml
            string baseUrl = relevantDirPath + ".xml";


            if (displayer.Status == DisplayStatus.Canceled)
            {
                throw new OperationCanceledException(
                    "The CLK installation operation was cancelled by user");
            }


            //Checks cover image.
            string coverImageUrl = null;
            if (package.CoverImage != null)
            {
                // This test must match the one in GetApproximateSize. A cover with a negative
                // Location or a zero Size is neither copied nor counted.
                if (package.CoverImage.Location >= 0 &&
                    package.CoverImage.Size > 0)
                {
                    //Extracts the attached file in the raw package from the raw package.
                    //Example) C:\WINDOWS\TEMP\2343597E-1B53-4aa8-A091-236B05AB0FF22.tmp
                    string coverImagePath = package.CoverImage.Extract();
                    string checksum = cal.MD5CalcFile(coverImagePath);
                    string extension = package.CoverImage.Extension;
                    coverImageUrl = GetUniqueRelativeUrl(baseDirPath, uniqueFolderName, checksum, extension);

                    string imageCopyPath = Path.Combine(baseDirPath, coverImageUrl);
                    using (CvFileCopier copier = new CvFileCopier())
                    {
                        copier.CopyFile(coverImagePath, imageCopyPath, true);
                    }
                    copiedSize += package.CoverImage.Size;
                    displayer.Progress = copiedSize / totalSize;
                }
            }


            //Copies the meta data attributes.
            string seriesName = null;
            if (package.Series != null &&
                !string.IsNullOrEmpty(package.Series.Name))
            {
                seriesName = package.Series.Name;
            }

            string yearValue = package.Year;


            //Exports the clk package to xml file.
            CLK clkDocument = new CLK
            {
                Title = RemoveAsciiControlCharacters(package.Title),
                Audience = package.IntendedAudienceValue,
                BaseUrl = baseUrl,
                BroadcastDate = null,
                Country = package.Country,
                CoverImage = coverImageUrl,
                Description = RemoveAsciiControlCharacters(package.Description),
                Distributor = package.Distributor,
                Duration = package.Duration,
                ItemCode = package.Identifier,
                LocalRefFactor = localRefFactor,
                Producer = package.Producer,
                Publisher = package.Publisher,
                Rating = package.AudienceRatingID,
                Series = seriesName,
                Source = string.IsNullOrEmpty(package.Source) ? null : package.Source,
                Year = yearValue,
                Comment = context.Comment,
            };

            //Gets tags from the package and saves them into the xml file.
            var cQuery1 = from t in package.Tags
                          where !string.IsNullOrEmpty(t.Name)
                          select t.Name;
            // Distinct compares ordinally and is case-sensitive, so "Math" and "math" both stay.
            // Example: "math", "", "math", "science" gives "math;science". With no tags the result
            // is empty.
            var cQuery2 = cQuery1.Distinct();
            string tagString = string.Empty;
            foreach (string name in cQuery2)
            {
                tagString = tagString + name + ";";
            }

            clkDocument.Tags = tagString.TrimEnd(';');


            //Installs the Clk package.
            foreach (ClkPackage.Chapter chapter in package.Chapters)
            {
                // Cancellation is seen only between chapters, so a chapter in progress finishes
                // first. Files copied before the cancel stay in the folder.
                if (displayer.Status == DisplayStatus.Canceled)
                {
                    throw new OperationCanceledException(
                        "The CLK installation operation was cancelled by user");
                }


                //Extracts the attached file in the raw package from the raw package.
                //Example) C:\WINDOWS\TEMP\2343597E-1B53-4aa8-A091-236B05AB0FF2.tmp
                string attachedPath = chapter.Extract();


                //Updates information to displayer.
                displayer.Status = DisplayStatus.Running | DisplayStatus.WriteMessage;
                // Chapter.Number fills both places, e.g. chapter 3 of 10 gives "Importing Chapter
                // 3 (3/10)...".
                displayer.Message = string.Format("Importing Chapter {0} ({0}/{1})...",
                    chapter.Number, package.Chapters.Count);


                //Calculates chapter's total duration.
                int duration = chapter.Time;
                // A chapter time of zero or less is measured from the extracted file instead. The
                // result is truncated to whole seconds.
                if (duration <= 0)
                {
                    duration = (int)cal.CalculateVideoDuration(attachedPath);
                }
                // After the loop this sum replaces package.Duration in the XML.
                totalSeconds += duration;


                //Gets checksum.
                string checksum = chapter.Checksum;
                // The MD5 fallback hashes the file before it is encrypted below, so the checksum
                // describes the plain content.
                if (string.IsNullOrEmpty(chapter.Checksum))
                {
                    checksum = cal.MD5CalcFile(attachedPath);
                }
                string extension = chapter.Extension;
                // The name is checked against files already on disk. Two chapters with the same
                // checksum get different names only because the first is copied before the next
                // name is chosen, e.g. "abc.mp4" then "abc (1).mp4". If the copies were deferred,
                // both would get the same path.
                string relativeUrl = GetUniqueRelativeUrl(baseDirPath, uniqueFolderName, checksum, extension);
                CLKChapter clkChapter = new CLKChapter
                {
                    Checksum = checksum,
                    Duration = duration,
                    Path = relativeUrl,
                    Title = chapter.Title,
                };
                clkDocument.Chapters.Add(clkChapter);

                //Encrypts the source file to the destination file.
                crypto.EncryptFile(attachedPath);

                //Copies the encrypted file to the shared folder.
                string copyDestPath = Path.Combine(baseDirPath, relativeUrl);
                using (CvFileCopier copier = new CvFileCopier())
                {
                    copier.CopyFile(attachedPath, copyDestPath, true);
                }

                //Deletes the original temp file.
                CvTempFileController.DeleteFile(attachedPath);

                //Increases copied file size.
                copiedSize += chapter.Size;
                displayer.Progress = copiedSize / totalSize;


                //Copies subtitle file if exists.
                if (chapter.SubtitleFile != null)
                {
                    // The subtitle takes the chapter's final name, so "abc (1).mp4" gets "abc
                    // (1).srt" in the same folder. An existing file of that name is deleted and
                    // replaced.
                    string subtitleFileName = Path.GetFileNameWithoutExtension(copyDestPath);
                    string subtitleDestPath = Path.Combine(
                        relevantDirPath,
                        subtitleFileName + ".srt");
                    if (File.Exists(subtitleDestPath))
                        File.Delete(subtitleDestPath);

                    chapter.SubtitleFile.CopyTo(subtitleDestPath);
                    copiedSize += chapter.SubtitleFile.Size;
                    displayer.Progress = copiedSize / totalSize;
                }
            }


            //Updates total duration of video contents.
            clkDocument.Duration = GetReadableVideoDuration(totalSeconds);


            //Installs Resource files.
            foreach (ClkPackage.Resource resource in package.Resources)
            {
                displayer.Message = string.Format("Importing Resource {0}...",
                    resource.Title);

                //Extracts the attached file in the raw package from the raw package.
                //Example) C:\WINDOWS\TEMP\2343597E-1B53-4aa8-A091-236B05AB0FF2.tmp
                string attachedPath = resource.Extract();


                //Gets checksum.
                string checksum = resource.Checksum;
                if (string.IsNullOrEmpty(checksum))
                {
                    checksum = cal.MD5CalcFile(attachedPath);
                }
                string extension = resource.Extension;
                string relativeUrl = GetUniqueRelativeUrl(baseDirPath, uniqueFolderName, checksum, extension);
                CLKFileItem clkResource = new CLKFileItem
                {
                    Checksum = checksum,
                    Path = relativeUrl,
                    Title = resource.Title,
                };
                clkDocument.Resources.Add(clkResource);

                //Copies the original file to the shared folder.
                string copyDestPath = Path.Combine(baseDirPath, relativeUrl);
                using (CvFileCopier copier = new CvFileCopier())
                {
                    copier.CopyFile(attachedPath, copyDestPath, true);
                }

                //Increases copied file size.
                copiedSize += resource.Size;
                displayer.Progress = copiedSize / totalSize;
            }


            //Writes Clk xml to the file.
            clkDocument.Save().Save(baseUrl, SaveOptions.None);

            // Set outright so progress ends at 1 whatever the running total reached.
            displayer.Progress = 1;

            return relevantDirPath;
        }

        /// <summary>
        /// Copies the metadata of the package to the share directory.
        /// </summary>
        /// <param name="context">The import context used for copying the package to the share directory.</param>
        public void CopyPackageMetadataToShare(ImportContext context)
        {
            ValidateParameters(context);

            // This path uses baseName directly with no uniqueness check. An existing
            // "{baseName}.xml" is overwritten, and item paths point into a folder named baseName.
            var package = context.Package;
            var binaryDirPath = context.BinaryDirPath;
            var dirName = context.ShareFolderName;
            var baseName = context.BaseName;
            var localRefFactor = context.LocalRefFactor;
            int totalSeconds = 0;

            //Creates a directory for this video package.
            //Example) c:\Public\Teacher\media\Shared\{Directory Name}\
            string baseDirPath = LongPath.Combine(
                binaryDirPath,
                "Shared",
                dirName
                );
            CvTempFileController.CreateDirectoryIfNotExists(baseDirPath);

            //Gets the metadata xml file path in the base directory.
            var metadataFilePath = Path.Combine(baseDirPath, string.Format("{0}.xml", baseName));

            //Checks cover image.
            string coverImageUrl = null;
            if (package.CoverImage != null)
            {
                // No file is copied here. A cover is listed only when it has a size and a known
                // checksum, because the checksum forms its name.
                if (package.CoverImage.Size > 0 && !string.IsNullOrWhiteSpace(package.CoverImage.Checksum))
                {
                    coverImageUrl = GetRelativeUrl(baseName, package.CoverImage.Checksum, package.CoverImage.Extension);
                }
            }

            //Copies the meta data attributes.
            string seriesName = null;
            if (!string.IsNullOrWhiteSpace(package.Series?.Name))
            {
                seriesName = package.Series.Name;
            }

            string yearValue = package.Year;

            //Exports the clk package to xml file.
            CLK clkDocument = new CLK
            {
                Title = RemoveAsciiControlCharacters(package.Title),
                Audience = package.IntendedAudienceValue,
                BaseUrl = metadataFilePath,
                BroadcastDate = package.DateBroadcast,
                Country = package.Country,
                CoverImage = coverImageUrl,
                Description = RemoveAsciiControlCharacters(package.Description),
                Distributor = package.Distributor,
                Duration = package.Duration,
                ItemCode = package.Identifier,
                LocalRefFactor = localRefFactor,
                Producer = package.Producer,
                Publisher = package.Publisher,
                Rating = package.AudienceRatingID,
                Series = seriesName,
                Source = string.IsNullOrEmpty(package.Source) ? null : package.Source,
                Year = yearValue,
                GlobalId = package.GlobalID,
                Comment = context.Comment,
            };

            //Gets tags from the package and saves them into the xml file.
            var cQuery1 = from t in package.Tags
                          where !string.IsNullOrEmpty(t.Name)
                          select t.Name;
            var cQuery2 = cQuery1.Distinct();
            string tagString = string.Empty;
            foreach (string name in cQuery2)
            {
                tagString = tagString + name + ";";
            }

            clkDocument.Tags = tagString.TrimEnd(';');


            //Installs the Clk package.
            foreach (ClkPackage.Chapter chapter in package.Chapters)
            {
                //Calculates chapter's total duration.
                int duration = chapter.Time;
                // Chapter times are summed as given, with no measuring fallback. Chapters left out
                // of the list below for lacking a checksum are still counted.
                totalSeconds += duration;

                //Gets checksum.
                var checksum = chapter.Checksum;
                // Only items with a stored checksum are listed, since there is no extracted file
                // to hash for a name.
                if (!string.IsNullOrEmpty(chapter.Checksum))
                {
                    var extension = chapter.Extension;
                    var relativeUrl = GetRelativeUrl(baseName, checksum, extension);

                    CLKChapter clkChapter = new CLKChapter
                    {
                        Checksum = checksum,
                        Duration = duration,
                        Path = relativeUrl,
                        Title = chapter.Title,
                    };
                    clkDocument.Chapters.Add(clkChapter);
                }
            }

            //Updates total duration of video contents.
            clkDocument.Duration = GetReadableVideoDuration(totalSeconds);


            //Resources
            foreach (ClkPackage.Resource resource in package.Resources)
            {
                //Gets checksum.
                var checksum = resource.Checksum;
                if (!string.IsNullOrEmpty(checksum))
                {
                    var extension = resource.Extension;
                    var relativeUrl = GetRelativeUrl(baseName, checksum, extension);

                    CLKFileItem clkResource = new CLKFileItem
                    {
                        Checksum = checksum,
                        Path = relativeUrl,
                        Title = resource.Title,
                    };
                    clkDocument.Resources.Add(clkResource);
                }
            }

            try
            {
                clkDocument.Save().Save(metadataFilePath, SaveOptions.None);
            }
            catch (Exception ex)
            {
                // Rethrown with the target path so the message says which file failed. Only the
                // inner message text is kept.
                throw new Exception($"Failed to save the video metadata to a file at {metadataFilePath}" +
                    $"{Environment.NewLine}{Environment.NewLine}Error Details: {ex.Message}");
            }
        }

        private void ValidateParameters(ImportContext context)
        {
            if (context?.Package == null)
                throw new Exception("No video metadata is available.");

            // Whitespace-only titles are rejected here, whereas CopyPackageToShare rejects only
            // null or empty ones.
            if (string.IsNullOrWhiteSpace(context.Package.Title))
                throw new Exception("Video metadata might be corrupted.");

            if (string.IsNullOrWhiteSpace(context.BinaryDirPath))
                throw new Exception("ElvaRia Data path value is empty.");

            if (string.IsNullOrWhiteSpace(context.ShareFolderName))
                throw new Exception("Working folder name is empty.");

            var folderName = GetFolderName(context.ShareFolderName);
            // Removing characters never changes case, so this case-insensitive comparison rejects
            // the same names as the ordinal one in CopyPackageToShare.
            if (!context.ShareFolderName.Equals(folderName, StringComparison.OrdinalIgnoreCase))
                throw new Exception(string.Format(
                    "The working folder '{0}' contains invalid path characters.",
                    context.ShareFolderName
                    ));

            if (string.IsNullOrWhiteSpace(context.BaseName))
                throw new Exception("Video metadata XML file name is empty.");

            string fileName = GetFileName(context.BaseName);
            if (!context.BaseName.Equals(fileName, StringComparison.OrdinalIgnoreCase))
                throw new Exception(string.Format(
                    "The file name '{0}' contains invalid file name characters.",
                    context.BaseName
                    ));
        }

        /// <summary>
        /// Gets unused folder name in a specified directory.
        /// </summary>
        /// <param name="baseName">Requesting directory name.</param>
        /// <param name="shareDirPath">Destination directory path.</param>
        /// <returns>Returns a unused directory name.</returns>
        private string GetUniqueFolderName(string baseName, string shareDirPath)
        {
            string validName = LongPath.EscapeFileName(baseName, "", true);
            string uniqueDirName = validName;
            int nSuffix = 0;

            //Checks file name and increases its suffix number if exists.
            while (true)
            {
                var relevantDirPath = LongPath.Combine(shareDirPath, uniqueDirName);
                var xmlFilePath = relevantDirPath + ".xml";

                // The metadata XML sits beside the folder under the same name, so a name counts as
                // taken if either the folder or "{name}.xml" exists. The tries run "Lesson",
                // "Lesson(1)", "Lesson(2)", with no space before the suffix.
                if (!Directory.Exists(relevantDirPath) && !File.Exists(xmlFilePath))
                    break;

                nSuffix += 1;
                uniqueDirName = string.Format("{0}({1})", validName, nSuffix);
            }

            return uniqueDirName;
        }

        /// <summary>
        /// Returns a path relative to baseDirPath in the form "{folder}\{checksum}{extension}".
        /// While a file of that name exists, it adds " (n)" with n counting from 1. The extension
        /// is appended as is, so it must carry its leading dot.
        /// </summary>
        private string GetUniqueRelativeUrl(
            string baseDirPath,
            string relevantDirName,
            string checksum,
            string extension)
        {
            int nSuffix = 1;

            string path1 = string.Format("{0}\\{1}{2}",
                relevantDirName, checksum, extension);

            //Checks file name and increases its suffix number if exists.
            string path2 = Path.Combine(baseDirPath, path1);
            while (File.Exists(path2))
            {
                path1 = string.Format("{0}\\{1} ({2}){3}",
                    relevantDirName, checksum, nSuffix, extension);

                path2 = Path.Combine(baseDirPath, path1);
                nSuffix += 1;
            }

            return path1;
        }


        private string GetRelativeUrl(
            string relevantDirName,
            string checksum,
            string extension)
        {
            return string.Format("{0}\\{1}{2}",
                relevantDirName, checksum, extension);
        }

        /// <summary>
        /// Gets approximate size of the Clk package with attached files.
        /// </summary>
        /// <param name="clkPkg">clk package.</param>
        /// <returns>Returns converted size in byte.</returns>
        private double GetApproximateSize(ClkPackage clkPkg)
        {
            // Sums the same items the import adds to copiedSize: the cover image under the same
            // Location and Size test, each chapter with its subtitle, and each resource. If the
            // two sides drift apart, progress will not track the work.
            long returnSize = 0;

            //Cover Image
            if (clkPkg.CoverImage != null)
            {
                if (clkPkg.CoverImage.Location >= 0 &&
                    clkPkg.CoverImage.Size > 0)
                {
                    returnSize += clkPkg.CoverImage.Size;
                }
            }

            //Chapter
            foreach (ClkPackage.Chapter chapter in clkPkg.Chapters)
            {
                returnSize += chapter.Size;

                //Subtitle File
                if (chapter.SubtitleFile != null)
                {
                    returnSize += chapter.SubtitleFile.Size;
                }
            }

            //Resources
            foreach (ClkPackage.Resource resource in clkPkg.Resources)
            {
                returnSize += resource.Size;
            }

            return returnSize;
        }

        /// <summary>
        /// Gets a readable time format from a time seconds value.
        /// </summary>
        /// <param name="totalSeconds">total seconds.</param>
        /// <returns>Returns readable video duration.</returns>
        private string GetReadableVideoDuration(int totalSeconds)
        {
            // A partial minute rounds up, and the singular form is used for 0 and 1. Examples: 0
            // -> "0 Minute", 59 -> "1 Minute", 61 -> "2 Minutes", 3600 -> "1 Hour", 5430 -> "1
            // Hour 31 Minutes". If anything throws, this default is returned.
            string returnDuration = "0 Minute";

            try
            {
                TimeSpan time = TimeSpan.FromSeconds(totalSeconds);
                int totalHours = time.Hours;
                int totalMinutes = time.Minutes;

                // Leftover seconds count as a whole minute, e.g. 3601 seconds gives 1 hour and 1
                // minute.
                if (time.Seconds > 0)
                    totalMinutes += 1;


                if (totalHours < 1)
                {
                    if (totalMinutes > 1)
                    {
                        returnDuration = string.Format("{0} Minutes", totalMinutes);
                    }
                    else
                    {
                        returnDuration = string.Format("{0} Minute", totalMinutes);
                    }
                }
                else
                {
                    string formattedHours;
                    if (totalHours > 1)
                    {
                        formattedHours = string.Format("{0} Hours", totalHours);
                    }
                    else
                    {
                        formattedHours = string.Format("{0} Hour", totalHours);
                    }

                    if (totalMinutes > 1)
                    {
                        returnDuration = string.Format("{0} {1} Minutes",
                            formattedHours, totalMinutes);
                    }
                    else if (totalMinutes == 0)
                    {
                        returnDuration = formattedHours;
                    }
                    else
                    {
                        returnDuration = string.Format("{0} {1} Minute",
                            formattedHours, totalMinutes);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }

            return returnDuration;
        }

        private string RemoveAsciiControlCharacters(string content)
        {
            // Null and empty both become an empty string, so titles and descriptions passed
            // through here are never null.
            if (string.IsNullOrEmpty(content))
                return string.Empty;

            // https://stackoverflow.com/questions/16664987/can-i-find-and-replace-ascii-control-characters-with-the-c-sharp-regex-class
            string replaceWith = string.Empty;

            string result = Regex.Replace(content,
                @"[\u0000-\u0008\u000B-\u000C\u000E-\u001F\u007F]",
                replaceWith);

            return result;
        }
    }
}
