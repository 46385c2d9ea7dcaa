/*
 * Builds one shared service container for library sync file conversion and registers three things
 * in it: a search progress object, a file searcher and a distribution manager. InitializeServices
 * holds an access token and checks a flag, reads the library paths, registers the searcher with
 * its progress, and registers the manager last. Services stays null until the first call builds a
 * container.
 */
using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.Services.Controllers;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Accelerate.Services
{
    static class LibrarySyncFileConversionDistributionServiceProvider
    {
        /// <summary>
        /// Indicate the thread accessing the service.
        /// </summary>
        static int serviceAccessToken = 0;

        /// <summary>
        /// Indicate the whether the service is already initialized.
        /// </summary>
        static bool serviceInitialized;

        /// <summary>
        /// Filled by InitializeParameters and read by SetupAccelerator when it creates the
        /// searcher.
        /// </summary>
        static string binaryDirPath;

        static string databaseFilePath;

        static string localCacheDataDirPath;

        static ServiceContainer services;
        /// <summary>
        /// Gets the services controller.
        /// </summary>
        public static ServiceContainer Services
        {
            get { return services; }
        }
        /// <summary>
        /// Initialize the data acceleration services.
        /// </summary>
        public static void InitializeServices(IServiceProvider parentProvider)
        {
            ThreadSafeAccessor.AcquireAccess(ref serviceAccessToken);

            // make sure this only get called once.
            if (serviceInitialized)
            {
                ThreadSafeAccessor.ReturnAccess(ref serviceAccessToken);
                return;
            }

            try
            {
                services = new ServiceContainer(parentProvider);

                // The parameters must be read first because SetupAccelerator passes the path
                // fields to the searcher factory, and the manager is created last, when the
                // container already holds the progress and the searcher.
                InitializeParameters(services);
                SetupAccelerator(services);
                SetupLocalServices(services);
            }
            catch
            {
                ThreadSafeAccessor.ReturnAccess(ref serviceAccessToken);
                throw;
            }

            serviceInitialized = true;

            ThreadSafeAccessor.ReturnAccess(ref serviceAccessToken);
        }

        private static void InitializeParameters(ServiceContainer services)
        {
            binaryDirPath = LibraryInfo.BinaryDirPath;
            databaseFilePath = LibraryInfo.DatabaseFilePath;
            localCacheDataDirPath = LibraryInfo.LocalCacheDirPath;
        }

        private static void SetupAccelerator(ServiceContainer services)
        {
            // The base location comes first, followed by the additional sync locations, so two
            // additional entries give a list of three with the base at index 0.
            var additionalLocations = new List<DataLocations>
            {
                    ServerServiceProvider.BaseLocation
            };
            additionalLocations.AddRange(ServerServiceProvider.AdditionalSyncLocations);

            // prepare the file search progress.
            var progress = new FileSearchProgress();
            services.AddService(typeof(FileSearchProgress), progress);
            // The same progress instance is registered under both types, so a request for either
            // one resolves to a single object.
            services.AddService(typeof(IDisplayer), progress);

            // create a searcher for the library sync file conversion.
            IFileSearcher syncFileConversionSearcher = FileSearcherFactory.CreateLibrarySyncFileConversionSearcher(services, binaryDirPath, databaseFilePath, additionalLocations, localCacheDataDirPath);
            services.AddService(typeof(IFileSearcher), syncFileConversionSearcher);
        }

        private static void SetupLocalServices(ServiceContainer services)
        {
            IFileDistributionServiceManager librarySyncFileConversionManager = new LibrarySyncFileConversionManager(services);
            services.AddService(typeof(IFileDistributionServiceManager), librarySyncFileConversionManager);
        }
    }
}
