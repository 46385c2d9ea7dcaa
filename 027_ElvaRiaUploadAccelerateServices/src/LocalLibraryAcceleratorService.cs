/*
 * Answers accelerator queries over WCF. On each call it resolves IOnlineFileSearcher,
 * FileSearchProgress or ILibraryInfoManager from ServerServiceProvider.Services and passes that
 * service's result back. Every operation logs any exception. All except GetNextSyncFile then
 * return a fixed fallback instead of a fault, so clients have to treat those values as signs of
 * failure.
 */
using System;
using System.IO;
using System.Linq;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services.Extensions;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalLibraryAcceleratorService :
        IAcceleratorService
    {
        #region Public Methods

        /// <summary>
        /// When the lookup throws, the caller gets null. Otherwise it gets whatever the searcher
        /// returns, left open for WCF to send.
        /// </summary>
        [OperationBehavior(AutoDisposeParameters = true)]
        Stream IAcceleratorService.GetDataStream(Guid checksum)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var searcher =
                    serviceProvider.GetService<IOnlineFileSearcher>();
                Stream stream = searcher.GetDataStream(checksum);

                return stream;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{C4E994D3-D5FE-4224-8A0F-669382EF8D5D}");
                return null;
            }
        }

        LibraryOnlineFileInfo IAcceleratorService.GetNextSyncFile()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var searcher =
                    serviceProvider.GetService<IOnlineFileSearcher>();
                LibraryOnlineFileInfo info = searcher.GetNextFile();

                return info;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{0503E192-2674-4015-A255-116B31499B00}");
                // This is the only operation here that surfaces a failure to the client. The
                // exception message becomes both the reason and the detail of the string fault the
                // contract declares.
                throw new FaultException<string>(ex.Message, ex.Message);
            }
        }

        bool IAcceleratorService.IsRepositoryAnalyzed()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var searcher =
                    serviceProvider.GetService<IOnlineFileSearcher>();
                bool returnValue = searcher.IsSearchCompleted();

                return returnValue;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{F8C23ED6-1382-4D89-830B-B376177E2B8D}");
                // A failure is reported as true, so an error reads the same as a completed search.
                return true;
            }
        }

        RemoteFileSearchProgress IAcceleratorService.GetFileSearchProgress()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                // FileSearchProgress is resolved by its concrete type, then converted by an
                // extension method into the contract's RemoteFileSearchProgress.
                var progress =
                    serviceProvider.GetService<FileSearchProgress>();
                RemoteFileSearchProgress returnValue =
                    progress.ConvertToRemoteFileSearchProgress();

                return returnValue;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{FCD10A48-EC4E-43EB-81AC-C5FFD8D9F392}");
                return null;
            }
        }

        LibraryVideoChapterInfo[] IAcceleratorService.GetChapters()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ILibraryInfoManager>();
                var chapterItems = manager.GetChapters();

                // Only the values of the chapter collection are sent. Its keys are dropped, and
                // ToArray copies the values into a new array in the collection's enumeration
                // order.
                return chapterItems.Values.ToArray();
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{BD603EDA-873C-45A8-BB68-AE27E80D0709}");
                return null;
            }
        }

        Guid IAcceleratorService.GetDataStamp()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ILibraryInfoManager>();
                Guid returnValue = manager.GetDataStamp();

                return returnValue;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{BF5B1151-BCF2-4C11-AABC-7F0101A06CBA}");
                // On failure the caller receives Guid.Empty instead of a fault.
                return Guid.Empty;
            }
        }

        #endregion
    }
}
