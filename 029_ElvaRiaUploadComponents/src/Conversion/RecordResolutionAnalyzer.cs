/*
 * Chooses output data locations for a package from its highest detected resolution, using services
 * found through a container chained to a parent provider. Both public methods do nothing for a
 * package without chapters, fetch a displayer and a resolver, report the detected resolution, and
 * pick a mobile or tablet location by comparing it with the resolution mapped from MP4_1080.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using System.Web.Services;

namespace ElvaRia.Upload.Components.Conversion
{
    public class RecordResolutionAnalyzer : IDisposable,
        IServiceProvider
    {
        private bool disposed;
        /// <summary>
        /// Created in the constructor with the parent provider, so lookups it cannot satisfy fall
        /// through to that parent.
        /// </summary>
        private ServiceContainer services;

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Any exception from disposing the container is swallowed, and the object is still
                // marked disposed so later calls do nothing.
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            // Returns null once the container reference is missing rather than throwing.
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        public RecordResolutionAnalyzer(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~RecordResolutionAnalyzer()
        {
            Dispose(false);
        }

        /// <summary>
        /// Lazy iterator: nothing, including the display message, happens until enumeration; an
        /// empty or null chapter list yields an empty sequence.
        /// </summary>
        public IEnumerable<DataLocations> GetRecordDataLocations(ClkPackage package)
        {
            if (package.Chapters != null && package.Chapters.Count() > 0)
            {
                var display = this.GetService<IDisplayer>();

                var resolutionResolver = this.GetService<RecordResolutionResolver>();

                var resolution = resolutionResolver.GetMaxResolution(package);

                // A resolution of zero or less means detection failed, so only the failure message
                // is shown and nothing is yielded.
                if (resolution > 0)
                {
                    display.Message = string.Format("{0}'s resolution is {1}", package.Title, resolution);

                    var winformsCompatibleDataLocation = resolutionResolver.GetDataLocationByResolutionForMobile(resolution);
                    // The mobile location is yielded first for every detected resolution; a
                    // second, tablet location follows only when the resolution reaches the
                    // MP4_1080 threshold.
                    yield return winformsCompatibleDataLocation;

                    var youtubeDataLocation = resolutionResolver.GetResolutionByDataLocation(DataLocations.MP4_1080);
                    if (resolution >= youtubeDataLocation)
                    {
                        var winMediaSupportedDataLocation = resolutionResolver.GetDataLocationByResolutionForTablet(resolution);
                        yield return winMediaSupportedDataLocation;
                    }
                }
                else
                {
                    display.Message = string.Format("Cannot detect {0}'s resolution.", package.Title);
                }
            }
        }

        public DataLocations GetHighestQualityDataLocation(ClkPackage package)
        {
            // Fallback returned when there are no chapters or the resolution cannot be detected.
            var resolution = DataLocations.MP4_240;

            if (package.Chapters != null && package.Chapters.Count() > 0)
            {
                var display = this.GetService<IDisplayer>();

                var resolutionResolver = this.GetService<RecordResolutionResolver>();

                var maxResolution = resolutionResolver.GetMaxResolution(package);

                if (maxResolution > 0)
                {
                    display.Message = string.Format("{0}'s resolution is {1}", package.Title, maxResolution);

                    var youtubeDataLocation = resolutionResolver.GetResolutionByDataLocation(DataLocations.MP4_1080);

                    // Unlike the iterator, only one location is returned: tablet at or above the
                    // threshold, mobile below it.
                    if (maxResolution >= youtubeDataLocation)
                        resolution = resolutionResolver.GetDataLocationByResolutionForTablet(maxResolution);
                    else
                        resolution = resolutionResolver.GetDataLocationByResolutionForMobile(maxResolution);
                }
                else
                {
                    display.Message = string.Format("Cannot detect {0}'s resolution.", package.Title);
                }
            }
            return resolution;
        }
    }
}
