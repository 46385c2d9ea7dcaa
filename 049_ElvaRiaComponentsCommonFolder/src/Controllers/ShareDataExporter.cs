/*
 * Moves a .clk package from its source folder into the local library. It first checks that every
 * chapter and resource file sits inside the package folder and is not locked. It then builds a
 * ClkPackage from the CLK metadata and the data source's category, series and tag rows, and writes
 * it through CvdbWriter. Finally it moves the media files into the library's binary folders and
 * deletes what is left of the source. ExportToLibrary is the only public entry and calls these
 * private steps in that fixed order. The exporter also serves as a service provider, backed by a
 * child ServiceContainer of the constructor's provider, which Dispose releases.
 */
using System;
using System.IO;
using System.Linq;
using ElvaRiaPackageUtil;
using ElvaRia.Data.Local;

namespace ElvaRia.Components.CommonFolder.Controllers
{
    public class ShareDataExporter : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Set once the first Dispose call has run, so later calls do nothing.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// Child container created in the constructor; GetService reads from it and Dispose(true)
        /// releases it.
        /// </summary>
        private System.ComponentModel.Design.ServiceContainer services;

        /// <summary>
        /// Longest Year string kept in the package; LoadClkDetails cuts longer values to this many
        /// characters.
        /// </summary>
        private const int MaxProductionyearLengh = 20;

        #region Constructors and Destructors

        public void Dispose()
        {
            // Releases the container now and tells the runtime to skip the finalizer, since
            // nothing is left for it to do.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose(true) comes from Dispose and releases the service container; Dispose(false)
        /// comes from the finalizer and touches no managed object. Any exception thrown while
        /// disposing the container is swallowed, and the flag is set either way.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this._disposed)
            {
                if (disposing)
                {
                    try
                    {
                        this.services.Dispose();
                    }
                    catch
                    {
                        ;
                    }
                }

                this._disposed = true;
            }
        }

        /// <summary>
        /// Returns null when no container exists; otherwise the container answers, and a
        /// ServiceContainer falls back to its parent provider for types it does not hold itself.
        /// </summary>
        public object GetService(Type serviceType)
        {
            if (services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Wraps the caller's provider in a new ServiceContainer, so services registered on this
        /// container stay local while the parent's remain reachable.
        /// </summary>
        public ShareDataExporter(IServiceProvider parentProvider)
        {
            this.services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Runs only if Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~ShareDataExporter()
        {
            this.Dispose(false);
        }

        #endregion

        /// <summary>
        /// Export clicklip to local library
        /// </summary>
        public int ExportToLibrary(CLK srcClk, int destCategoryId, ILibraryDataSource datasource)
        {
            //validate the source files
            this.ValidateFiles(srcClk);

            // The file checks above run first, so a locked or out-of-folder file stops the export
            // before anything is written. The package is then filled in three steps, and
            // SetPermissionValue must come after LoadClkDetails because it stamps the chapters,
            // audios and resources that method adds.
            using (ClkPackage clkPkg = new ClkPackage())
            {
                this.LoadCategoryInfo(clkPkg, destCategoryId, datasource);
                this.LoadClkDetails(srcClk, clkPkg, datasource);
                this.SetPermissionValue(clkPkg, destCategoryId, datasource);

                // The writer targets the data source's database file and binary folder and is
                // disposed before any file is moved.
                using (CvdbWriter cvdbWriter = new CvdbWriter(datasource.DatabaseFilePath)
                {
                    BinaryDataPath = datasource.BinaryDirPath
                })
                {
                    // Adds the package as a record to the data source's RawData; the package ID
                    // read below and the chapter and resource IDs read by MoveFilesToLibrary are
                    // all taken after this call.
                    cvdbWriter.AddRecordToLibrary(clkPkg, datasource.RawData);
                    // Unless LocalRefFactor equals this exact value, license details are updated
                    // for the new ID and the matching CV_Videos row gets LocationRef set to its ID
                    // times 9138; for ID 2 that is 18276.
                    if (srcClk.LocalRefFactor != 8379)
                    {
                        cvdbWriter.UpdateElvaRiaLicenseDetails(clkPkg.ID);
                        var r = datasource.RawData.CV_Videos.FirstOrDefault(item => (item.ID == clkPkg.ID));
                        if (r != null)
                        {
                            r.LocationRef = r.ID * 9138;
                            // Accepts the pending LocationRef change in RawData.
                            datasource.RawData.AcceptChanges();
                        }
                    }
                }


                //move the files from source to local library
                this.MoveFilesToLibrary(srcClk, clkPkg, datasource);

                //Remove the source files
                this.CleanClkFile(srcClk);

                // The ID of the new library record, returned after the files have moved and the
                // source has been cleaned.
                return clkPkg.ID;
            }
        }

        /// <summary>
        /// Stores the target category ID even when no CV_Categories row matches it; only a matching
        /// row fills the Category object with its status, permission value and title.
        /// </summary>
        private void LoadCategoryInfo(ClkPackage clkPkg, int categoryId, ILibraryDataSource datasource)
        {
            clkPkg.CategoryID = categoryId;
            var r = datasource.RawData.CV_Categories.FirstOrDefault(item => (item.ID == categoryId));
            if (r != null)
                clkPkg.Category = new CvCategory()
                {
                    HomeStatus = r.HomeStatus,
                    ID = r.ID,
                    PermissionValue = r.PermissionValue,
                    Title = r.CategoryTitle,
                };
        }

        /// <summary>
        /// Copies the CLK metadata into the package. Optional text fields are copied only when
        /// non-empty, so an empty source value leaves the package's own value in place. Media paths
        /// are resolved against the folder holding the .clk file and rejected if they leave it.
        /// </summary>
        private void LoadClkDetails(CLK clk, ClkPackage clkPkg, ILibraryDataSource datasource)
        {
            if (!string.IsNullOrEmpty(clk.Title))
            {
                clkPkg.Title = clk.Title;
            }
            if (!string.IsNullOrEmpty(clk.Series))
            {
                // Series is matched by title, ignoring case. With no match the package gets
                // SeriesID 0 and a new CvSeries carrying only the source name; with a match it
                // gets the existing row's ID and stored title.
                var r = datasource.RawData.CV_Series.FirstOrDefault(item => (string.Compare(item.SeriesTitle, clk.Series, true) == 0));
                if (r == null)
                {
                    clkPkg.SeriesID = 0;
                    clkPkg.Series = new CvSeries
                    {
                        Name = clk.Series
                    };
                }
                else
                {
                    clkPkg.SeriesID = r.ID;
                    clkPkg.Series = new CvSeries()
                    {
                        ID = r.ID,
                        Name = r.SeriesTitle
                    };
                }
            }

            if (!string.IsNullOrEmpty(clk.Tags))
            {
                // Tags are split on ';', de-duplicated case-sensitively and sorted, and empty
                // entries are skipped: "b;a;;b" gives a and b. "News;news" stays two tags, and
                // both match the same existing row because the lookup ignores case.
                foreach (var tagName in clk.Tags.Split(';').Distinct().OrderBy(t => t))
                {
                    if (!string.IsNullOrEmpty(tagName))
                    {
                        // An unmatched tag keeps ID 0 and the name as written in the source.
                        var tagId = 0; var tagTitle = tagName;

                        var r = datasource.RawData.CV_Tags.FirstOrDefault(item => (string.Compare(item.TagTitle, tagName, true) == 0));
                        if (r != null)
                        {
                            tagId = r.ID;
                        }

                        var tag = new CvTag()
                        {
                            ID = tagId,
                            Name = tagTitle,
                        };
                        clkPkg.Tags.Add(tag);
                    }
                }
            }

            // The numeric type value is cast directly, so ClkPackage.ObjectType is read with the
            // same number as the CLK value.
            clkPkg.Package_Type = (ClkPackage.ObjectType)clk.ObjectTypeValue;
            if (!string.IsNullOrEmpty(clk.Duration))
            {
                clkPkg.Duration = clk.Duration;
            }

            if (!string.IsNullOrEmpty(clk.Year))
            {
                // A 25-character Year keeps its first 20 characters; 20 or fewer are copied
                // unchanged.
                clkPkg.Year = clk.Year.Length > MaxProductionyearLengh ? clk.Year.Substring(0, MaxProductionyearLengh) : clk.Year;
            }

            if (!string.IsNullOrEmpty(clk.Producer))
            {
                clkPkg.Producer = clk.Producer;
            }

            if (!string.IsNullOrEmpty(clk.ItemCode))
            {
                clkPkg.Identifier = clk.ItemCode;
            }

            if (!string.IsNullOrEmpty(clk.Distributor))
            {
                clkPkg.Distributor = clk.Distributor;
            }

            if (!string.IsNullOrEmpty(clk.Description))
            {
                clkPkg.Description = clk.Description;
            }

            // Audience, rating, broadcast date, attributes and protection fields are copied as
            // they are, with no empty check.
            clkPkg.IntendedAudienceValue = clk.Audience;

            clkPkg.AudienceRatingID = clk.Rating;

            if (!string.IsNullOrEmpty(clk.Publisher))
            {
                clkPkg.Publisher = clk.Publisher;
            }

            if (!string.IsNullOrEmpty(clk.Source))
            {
                clkPkg.Source = clk.Source;
            }

            clkPkg.DateBroadcast = clk.BroadcastDate;
            clkPkg.Attributes = clk.Attributes;
            clkPkg.ProtectedValue = clk.ProtectedValue;
            clkPkg.ProtectedKey = clk.ProtectedKey;
            clkPkg.IsExportable = Convert.ToBoolean(clk.IsExportable);
            // GlobalID is set only for a positive source value; zero or a negative value leaves
            // the package value untouched.
            if (clk.GlobalId > 0)
            {
                clkPkg.GlobalID = clk.GlobalId;
            }

            // Folder of the .clk file; every cover, chapter and resource path is taken relative to
            // it.
            var srcFilePath = Path.GetDirectoryName(clk.BaseUrl);

            // The cover image path is resolved inside the package folder, throwing IOException if
            // it escapes.
            if (!string.IsNullOrEmpty(clk.CoverImage))
            {
                clkPkg.CoverImage = new ClkPackage.AttachedFile()
                {
                    Path = CombineInPackageFolder(srcFilePath, clk.CoverImage)
                };
            }

            //Copy the chapters
            if (clk.ObjectTypeValue == (int)(CLK.CLKObjectType.AudioTrack))
            {
                // Audio tracks put every chapter in Audios, numbered from 1 in source order, and
                // any other type puts them in Chapters. MoveFilesToLibrary pairs these entries
                // with the source chapters by index, so the order must match.
                int ciNum = 1;
                foreach (var chapter in clk.Chapters)
                {
                    var srcFile = CombineInPackageFolder(srcFilePath, chapter.Path);
                    // A null title becomes an empty string.
                    var chapterTitle = string.IsNullOrEmpty(chapter.Title) ? string.Empty : chapter.Title;
                    var cvAudio = new ClkPackage.Audio()
                    {
                        Number = ciNum++,
                        Time = chapter.Duration,
                        Title = chapterTitle,
                        Path = srcFile,
                        Checksum = chapter.Checksum,
                    };
                    clkPkg.Audios.Add(cvAudio);
                }
            }
            else
            {
                int ciNum = 1;
                foreach (var chapter in clk.Chapters)
                {
                    var srcFile = CombineInPackageFolder(srcFilePath, chapter.Path);
                    var srcSubtitleFilePath = Path.GetDirectoryName(srcFile);
                    var chapterTitle = string.IsNullOrEmpty(chapter.Title) ? string.Empty : chapter.Title;
                    var cvChapter = new ClkPackage.Chapter()
                    {
                        Number = ciNum++,
                        Path = srcFile,
                        Title = chapterTitle,
                        Time = chapter.Duration,
                        Checksum = chapter.Checksum,
                    };
                    clkPkg.Chapters.Add(cvChapter);

                    // A subtitle is the .srt file with the chapter file's base name in the same
                    // folder, so chapters\ep1.mp4 looks for chapters\ep1.srt. Without that file
                    // the chapter is left without a subtitle.
                    var fileName = Path.GetFileNameWithoutExtension(chapter.Path);
                    var subtitleFile = Path.Combine(srcSubtitleFilePath, (fileName + ".srt"));
                    if (File.Exists(subtitleFile))
                    {
                        cvChapter.SubtitleAvailable = true;
                        cvChapter.SubtitleFile = new ClkPackage.ChapterSubtitle()
                        {
                            Chapter = cvChapter,
                            Path = subtitleFile
                        };
                    }
                }
            }

            // Resources are numbered from 1 on their own, separate from chapters, and are added
            // for every object type.
            int fiNum = 1;
            foreach (var attchedFile in clk.Resources)
            {
                var srcFile = CombineInPackageFolder(srcFilePath, attchedFile.Path);
                var resTitle = string.IsNullOrEmpty(attchedFile.Title) ? string.Empty : attchedFile.Title;

                var resource = new ClkPackage.Resource()
                {
                    Number = fiNum++,
                    Path = srcFile,
                    Title = resTitle,
                    Checksum = attchedFile.Checksum,
                };
                clkPkg.Resources.Add(resource);
            }
        }

        /// <summary>
        /// Set the permission value of files in a ClkPackage from destination category
        /// </summary>
        private void SetPermissionValue(ClkPackage clkPkg, int categoryId, ILibraryDataSource datasource)
        {
            // Permission falls back to 0 when the category row is missing. The one value is
            // stamped on the package and on each chapter, audio and resource, so this must run
            // after LoadClkDetails has filled those lists.
            int cVal = 0;
            var r = datasource.RawData.CV_Categories.FirstOrDefault(item => (item.ID == categoryId));

            if (r != null)
            {
                cVal = r.PermissionValue;
            }

            clkPkg.PermissionValue = cVal;

            foreach (var chapter in clkPkg.Chapters)
            {
                chapter.Permission = cVal;
            }

            foreach (var audio in clkPkg.Audios)
            {
                audio.Permission = cVal;
            }

            foreach (var attchedFile in clkPkg.Resources)
            {
                attchedFile.Permission = cVal;
            }
        }

        /// <summary>
        /// Moves each source chapter and resource into the library's binary folders, naming each
        /// file by the ID and extension of its package entry. Entries are paired with the source
        /// lists by index, which holds because LoadClkDetails adds one entry per source item in the
        /// same order.
        /// </summary>
        private void MoveFilesToLibrary(CLK clk, ClkPackage clkPkg, ILibraryDataSource datasource)
        {
            var srcFilePath = Path.GetDirectoryName(clk.BaseUrl);

            //move the chapters
            if (clk.ObjectTypeValue == (int)CLK.CLKObjectType.AudioTrack)
            {
                // Guards the index pairing below: more source chapters than package entries would
                // index past the end of the package list.
                if (clk.Chapters.Count > clkPkg.Audios.Count)
                {
                    throw new Exception("Not all of the audio chapter info is inserted into database.");
                }
            }
            else
            {
                if (clk.Chapters.Count > clkPkg.Chapters.Count)
                {
                    throw new Exception("Not all of the video chapter info is inserted into database.");
                }
            }
            // Audio goes under Audio, video chapters under Files, subtitles under Subtitles and
            // resources under Resources, all inside BinaryDirPath.
            string cvAudioPath = Path.Combine(datasource.BinaryDirPath, @"Audio\");
            string cvChapterPath = Path.Combine(datasource.BinaryDirPath, @"Files\");
            string cvSubtitlePath = Path.Combine(datasource.BinaryDirPath, @"Subtitles\");
            for (int i = 0; i < clk.Chapters.Count; i++)
            {
                var srcChapter = clk.Chapters[i];

                ClkPackage.Chapter chapter = null;
                var srcFile = CombineInPackageFolder(srcFilePath, srcChapter.Path);

                var destFile = string.Empty;

                if (clk.ObjectTypeValue != (int)CLK.CLKObjectType.AudioTrack)
                {
                    chapter = clkPkg.Chapters[i];
                    // The destination is the entry ID followed by its extension; ID 42 with
                    // Extension ".mp4" gives Files\42.mp4.
                    destFile = Path.Combine(cvChapterPath, $"{chapter.ID}{chapter.Extension}");
                }
                else
                {
                    var audio = clkPkg.Audios[i];
                    destFile = Path.Combine(cvAudioPath, $"{audio.ID}{audio.Extension}");
                }

                // Any existing file with that name is deleted first, since File.Move throws when
                // the destination already exists.
                if (File.Exists(destFile))
                {
                    File.Delete(destFile);
                }
                File.Move(srcFile, destFile);

                if (clk.ObjectTypeValue != (int)CLK.CLKObjectType.AudioTrack)
                {
                    // The video chapter now points at its library copy.
                    chapter.Path = destFile;
                    if (chapter.SubtitleAvailable)
                    {
                        var subtitle = chapter.SubtitleFile;
                        // The subtitle is moved only if its file still exists, and it is renamed
                        // to the chapter ID with .srt, for example 42.srt.
                        if (!string.IsNullOrWhiteSpace(subtitle?.Path) && File.Exists(subtitle.Path))
                        {
                            var dstFile = Path.Combine(cvSubtitlePath, $"{chapter.ID}.srt");
                            if (File.Exists(dstFile))
                            {
                                File.Delete(dstFile);
                            }
                            File.Move(subtitle.Path, dstFile);
                        }
                    }
                }
            }

            //And the resource files
            if (clk.Resources.Count > clkPkg.Resources.Count)
            {
                throw new Exception("Not all of the resource info is inserted into database.");
            }
            // Resources follow the same pattern: delete any file already at the target, move the
            // source file, then point the package entry at the new path.
            string cvFilePath = Path.Combine(datasource.BinaryDirPath, @"Resources\");
            for (int i = 0; i < clk.Resources.Count; i++)
            {
                var srcResource = clk.Resources[i];
                var srcFile = CombineInPackageFolder(srcFilePath, srcResource.Path);

                var resource = clkPkg.Resources[i];
                var destFile = Path.Combine(cvFilePath, $"{resource.ID}{resource.Extension}");
                if (File.Exists(destFile))
                {
                    File.Delete(destFile);
                }
                File.Move(srcFile, destFile);
                resource.Path = destFile;
            }
        }

        /// <summary>
        /// Deletes what is left of the source package after the move: the cover image, the whole
        /// folder of the first chapter and of the first resource with everything still inside, and
        /// finally the .clk file. Each step checks for existence first, so missing items are
        /// skipped.
        /// </summary>
        private void CleanClkFile(CLK clk)
        {
            var srcFilePath = Path.GetDirectoryName(clk.BaseUrl);

            // Remove cover image
            if (!string.IsNullOrEmpty(clk.CoverImage))
            {
                var imageFile = CombineInPackageFolder(srcFilePath, clk.CoverImage);
                if (File.Exists(imageFile))
                {
                    File.Delete(imageFile);
                }
            }

            //The chapter directory
            if (clk.Chapters.Count > 0)
            {
                // Only the first chapter's folder is removed, recursively; chapters stored in
                // other folders are not touched here.
                var chapter = clk.Chapters.First();
                var chapterDir = Path.GetDirectoryName(CombineInPackageFolder(srcFilePath, chapter.Path));
                if (Directory.Exists(chapterDir))
                {
                    Directory.Delete(chapterDir, true);
                }
            }

            //The resource directory
            if (clk.Resources.Count > 0)
            {
                var resource = clk.Resources.First();
                var resourceDir = Path.GetDirectoryName(CombineInPackageFolder(srcFilePath, resource.Path));
                if (Directory.Exists(resourceDir))
                {
                    Directory.Delete(resourceDir, true);
                }
            }

            //Remove .clk file itself
            if (File.Exists(clk.BaseUrl))
            {
                File.Delete(clk.BaseUrl);
            }
        }

        /// <summary>
        /// Reports a file as locked when opening it for read-write with no sharing raises
        /// IOException. A missing file also counts as locked, since FileNotFoundException and
        /// DirectoryNotFoundException derive from IOException; other errors, such as
        /// UnauthorizedAccessException, propagate.
        /// </summary>
        private bool IsFileLocked(string filename)
        {
            bool lockedStatus = false;
            try
            {
                using (var fileStream = File.Open(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { fileStream.Close(); }
            }
            catch (IOException)
            {
                lockedStatus = true;
            }

            return lockedStatus;
        }

        /// <summary>
        /// Joins a package-relative path to the package folder and throws IOException when the
        /// resolved path falls outside it. With base C:\pkg, media\a.mp4 passes, while ..\x.mp4
        /// resolves to C:\x.mp4 and is rejected. The trailing separator on the prefix keeps
        /// C:\pkg2\a from passing as inside C:\pkg, and the check ignores case. The returned path
        /// is the plain join, not the resolved one.
        /// </summary>
        private static string CombineInPackageFolder(string baseDir, string relativePath)
        {
            var combined = Path.Combine(baseDir, relativePath);
            // An empty base folder stands for the current directory.
            var fullBase = Path.GetFullPath(string.IsNullOrEmpty(baseDir) ? Directory.GetCurrentDirectory() : baseDir);
            var prefix = fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) ? fullBase : fullBase + Path.DirectorySeparatorChar;
            var fullPath = Path.GetFullPath(Path.Combine(fullBase, relativePath));
            if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new IOException($"The file '{relativePath}' is not located inside the package folder.");
            }

            return combined;
        }

        /// <summary>
        /// Every chapter and resource path must sit inside the package folder and open exclusively,
        /// otherwise an IOException stops the export before anything is written. A null chapter or
        /// resource list is skipped here.
        /// </summary>
        private void ValidateFiles(CLK clk)
        {
            var srcFilePath = Path.GetDirectoryName(clk.BaseUrl);

            if (clk.Chapters != null)
            {
                //The chapter files
                foreach (var chapter in clk.Chapters)
                {
                    var srcFile = CombineInPackageFolder(srcFilePath, chapter.Path);
                    if (IsFileLocked(srcFile))
                    {
                        throw new IOException($"The process cannot access the chapter file at '{srcFile}', because it is being used by another process.");
                    }
                }
            }

            if (clk.Resources != null)
            {
                //The resource files
                foreach (var resource in clk.Resources)
                {
                    var srcFile = CombineInPackageFolder(srcFilePath, resource.Path);
                    if (IsFileLocked(srcFile))
                    {
                        throw new IOException($"The process cannot access the resource file at '{srcFile}', because it is being used by another process.");
                    }
                }
            }
        }
    }
}
