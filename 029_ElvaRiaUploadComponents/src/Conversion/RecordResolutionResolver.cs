/*
 * Picks the output data location, one of the MP4 renditions or the single tablet rendition, that
 * best matches the tallest video height among a package's chapters. Chapter heights come from a
 * VideoFileInfoManager lookup by checksum, falling back to analyzing the extracted chapter file
 * with a VideoFileInfoController. Progress and analysis errors go to an IDisplayer when one is
 * registered. All of these are resolved through a ServiceContainer chained to the parent provider
 * given to the constructor. The tallest height is then mapped to a location, with a special case
 * for 576-line MP4 packages and a cutoff at 1080.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Conversion
{
    public class RecordResolutionResolver : IDisposable, IServiceProvider
    {
        #region IDisposable Members

        /// <summary>
        /// Keeps container disposal to a single run across Dispose and the finalizer; errors during
        /// disposal are swallowed.
        /// </summary>
        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Explicit implementation, so it is reached only through an IServiceProvider reference; it
        /// forwards to the container chained to the parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        public RecordResolutionResolver(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~RecordResolutionResolver()
        {
            Dispose(false);
        }

        private ServiceContainer services;

        /// <summary>
        /// 576 is a special height for all-MP4 packages, and 1080 is the cutoff at and above which
        /// the tablet location is chosen.
        /// </summary>
        public const int ELVARIA_TV_RESOLUTION_2015 = 576;
        public const int TABLET_RESOLUTION_2015 = 1080;

        /// <summary>
        /// Maps each location to its nominal height; WMV_300 and any location not listed both give
        /// 300.
        /// </summary>
        public int GetResolutionByDataLocation(DataLocations location)
        {
            switch (location)
            {
                case DataLocations.MP4_240:
                    return 240;
                case DataLocations.MP4_360:
                    return 360;
                case DataLocations.MP4_480:
                    return 480;
                case DataLocations.MP4_720:
                    return 720;
                case DataLocations.MP4_1080:    //  Tablet Resolution 2015
                    return TABLET_RESOLUTION_2015;
                case DataLocations.WMV_300:
                    return 300;
                default:
                    return 300;
            }
        }

        /// <summary>
        /// Returns the tallest chapter height, or 0 when no chapter yields info with a positive
        /// height, which callers treat as unknown. Chapters without usable info are skipped.
        /// </summary>
        public int GetMaxResolution(ClkPackage package)
        {
            int resolution = 0;
            List<VideoFileInfo> infoList = new List<VideoFileInfo>();
            IDisplayer displayer = this.GetService<IDisplayer>();
            VideoFileInfoManager infoManager = this.GetService<VideoFileInfoManager>();

            if (displayer != null)
                displayer.Message = string.Format("Detecting '{0}' resolution ...", package.Title);

            foreach (ClkPackage.Chapter chapter in package.Chapters)
            {
                VideoFileInfo vinfo = GetVideoChapterInfo(chapter);
                if (vinfo != null && vinfo.Height > 0)
                    infoList.Add(vinfo);
            }

            if (infoList.Count > 0)
                resolution = infoList.Max(i => i.Height);

            return resolution;
        }

        public DataLocations GetDataLocationByResolutionForMobile(int resolution)
        {
            // Starts at the 240 rendition and steps upward; a negative difference means the
            // rendition is still below the source height. For 400: 240 gives -160, 360 gives -40,
            // and 480 is 80 above, more than 40, so MP4_360 wins. For 450, 480 is 30 above against
            // 90 below, so MP4_480 wins. Heights up to 240 stay at MP4_240, and anything over 720
            // ends at MP4_720.
            int minDiff = GetResolutionByDataLocation(DataLocations.MP4_240) - resolution;
            DataLocations location = DataLocations.MP4_240;

            SelectClosestResolution(ref minDiff, ref location, DataLocations.MP4_360, resolution);
            SelectClosestResolution(ref minDiff, ref location, DataLocations.MP4_480, resolution);
            SelectClosestResolution(ref minDiff, ref location, DataLocations.MP4_720, resolution);
            return location;
        }


        /// <summary>
        /// The resolution argument is ignored; every height at or above the cutoff maps to
        /// MP4_1080.
        /// </summary>
        public DataLocations GetDataLocationByResolutionForTablet(int resolution)
        {
            // For a tablet there is only one resolution available
            return DataLocations.MP4_1080;
        }

        public DataLocations GetHighestQualityLocation(ClkPackage pkg)
        {
            // MP4_240 is the result for a null package, a tallest height of 0, or any failure
            // while probing chapters, which is logged with the record ID.
            DataLocations location = DataLocations.MP4_240;
            int recordID = -1;
            try
            {
                if (pkg != null)
                {
                    recordID = pkg.ID;
                    int resolution = GetMaxResolution(pkg);
                    if (resolution > 0)
                    {
                        // 576 maps up to MP4_720 only when every chapter is MP4; otherwise 576
                        // goes through the mobile mapping and gives MP4_480, being 96 above 480
                        // and 144 below 720.
                        if (IsMP4Video(pkg) && resolution == ELVARIA_TV_RESOLUTION_2015)  // Check "== 576" Only for backward compatibility
                            location = DataLocations.MP4_720;
                        else if (resolution < TABLET_RESOLUTION_2015)   // Check "until 1080" Only for backward compatibility 
                            location = GetDataLocationByResolutionForMobile(resolution);
                        else
                            location = GetDataLocationByResolutionForTablet(resolution);
                    }
                }
            }
            catch (System.Exception e)
            {
                LoggerManager<CvLogger>.RecordMessage(e, string.Format("Fail to determine the highest resolution among the chapters. Record ID: {0}",
                    recordID), "{7457F606-9416-4AF8-A420-F23C65DC4AEA}");
            }
            return location;
        }

        /// <summary>
        /// Same mapping for a known height and extension, with the extension compared ignoring
        /// case: 576 with ".MP4" gives MP4_720 and 1080 gives MP4_1080. No exception handling here,
        /// and a height of 0 lands on MP4_240 through the mobile mapping.
        /// </summary>
        public DataLocations GetHighestQualityLocation(int resolution, string extension)
        {
            DataLocations? location = null;

            if (string.Compare(extension, ".mp4", true) == 0 && resolution == ELVARIA_TV_RESOLUTION_2015) // Check "== 576" Only for backward compatibility
            {
                location = DataLocations.MP4_720;
            }

            if (location == null)
            {                
                if (resolution < TABLET_RESOLUTION_2015) // Check "until 1080" Only for backward compatibility 
                    location = GetDataLocationByResolutionForMobile(resolution);
                else
                    location = GetDataLocationByResolutionForTablet(resolution);
            }

            return location.Value;
        }

        /// <summary>
        /// True only when every chapter's extension is .mp4 ignoring case, which also holds for a
        /// package with no chapters. A failure while reading chapters, such as a null extension, is
        /// logged and gives false.
        /// </summary>
        private bool IsMP4Video(ClkPackage pkg)
        {
            bool resolutionAvailable = false;
            int recordID = -1;
            try
            {
                if (pkg != null)
                {
                    recordID = pkg.ID;

                    var chapters = from ClkPackage.Chapter c in pkg.Chapters
                                   where c.Extension.ToLower() == ".mp4"
                                   select c;

                    if (chapters != null && chapters.Count() == pkg.Chapters.Count)
                        resolutionAvailable = true;
                }
            }
            catch (System.Exception e)
            {
                LoggerManager<CvLogger>.RecordMessage(e, string.Format("Fail to validate the clk package for the inclusion of MP4 chapters. Record ID: {0}",
                    recordID), "{C86939A8-A961-4516-B931-A571A42FAADE}");
            }
            return resolutionAvailable;
        }

        private VideoFileInfo GetVideoChapterInfo(ClkPackage.Chapter chapter)
        {
            IDisplayer displayer = this.GetService<IDisplayer>();
            VideoFileInfoManager infoManager = this.GetService<VideoFileInfoManager>();
            VideoFileInfoController videoInfoCtrl = this.GetService<VideoFileInfoController>();

            // Chapters without a checksum are skipped, since the checksum is the key for stored
            // video info.
            if (String.IsNullOrEmpty(chapter.Checksum))
                return null;

            string title = chapter.Record == null ? string.Empty : chapter.Record.Title;
            int number = chapter.Number;
            if (displayer != null)
                displayer.Message = string.Format("Detecting {0} (Chapter {1}) resolution...", title, number);

            string key = chapter.Checksum;
            VideoFileInfo vinfo = infoManager.GetVideoFileInfo(chapter.Checksum);
            // Stored info is reused only when its height is positive; otherwise the chapter is
            // analyzed again.
            if(vinfo == null || vinfo.Height <= 0)
            {
                // A chapter with a path is analyzed only if that file exists and is non-empty; one
                // without a path is analyzed when its Location is zero or more. In both cases the
                // chapter is extracted first and the extracted file is analyzed under the checksum
                // key.
                if (!string.IsNullOrEmpty(chapter.Path))
                {
                    System.IO.FileInfo fi = new System.IO.FileInfo(chapter.Path);
                    if (fi.Exists && fi.Length > 0)
                    {
                        string file = chapter.Extract();
                        try
                        {
                            vinfo = videoInfoCtrl.AnalyzeVideoFile(file, key);
                        }
                        catch (System.Exception e)
                        {
                            // Analysis errors are shown on the displayer, not rethrown; the
                            // earlier lookup result, possibly null or zero-height, is returned and
                            // GetMaxResolution then filters it out.
                            if (displayer != null)
                                displayer.Message = e.Message;
                        }
                    }
                }
                else if (chapter.Location >= 0)
                {
                    string file = chapter.Extract();
                    try
                    {
                        vinfo = videoInfoCtrl.AnalyzeVideoFile(file, key);
                    }
                    catch (System.Exception e)
                    {
                        if (displayer != null)
                            displayer.Message = e.Message;
                    }
                }
            }

            return vinfo;
        }

        /// <summary>
        /// Updates the running best location in place. While minDiff is negative, a candidate at or
        /// below the source height replaces the best. A candidate above it wins only if it is no
        /// farther above than the best is below, so ties go to the higher rendition. minDiff then
        /// becomes 0, and later calls change nothing.
        /// </summary>
        private void SelectClosestResolution(ref int minDiff, ref DataLocations location,
            DataLocations comparedLocation, int resolution)
        {
            if (minDiff < 0)
            {
                int diff = GetResolutionByDataLocation(comparedLocation) - resolution;
                if (diff <= 0)
                {
                    minDiff = diff;
                    location = comparedLocation;
                }
                else
                {
                    if (Math.Abs(minDiff) >= diff)
                        location = comparedLocation;
                    minDiff = 0;
                }
            }
        }
    }
}
