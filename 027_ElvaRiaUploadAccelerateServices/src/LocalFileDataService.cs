/*
 * Serves library data and cache data by checksum over WCF. Library data comes from an
 * IFileSearcher and cache data from an ICacheDataManager, each resolved from
 * ServerServiceProvider.Services on every call. The Info operations open a stream only to read its
 * length and close it right away, while the data operations hand the open stream to WCF to send.
 * The read operations log failures and rethrow them; the save and clean operations log failures
 * and swallow them.
 */
using System;
using System.IO;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// One instance serves every call, and calls may run at the same time, so the class keeps no
    /// fields and any state lives in the services it resolves per call.
    /// </summary>
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalFileDataService :
        IFileDataService
    {
        #region Public Methods

        /// <summary>
        /// Exists is true only when a stream was found and its length is above zero. A missing
        /// stream and an empty stream both give Exists false and Size 0; a 2048-byte stream gives
        /// Exists true and Size 2048.
        /// </summary>
        LibraryDataMessageContract IFileDataService.GetLibraryDataInfo(Guid checksum)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var searcher = serviceProvider.GetService<IFileSearcher>();

                long size = 0;
                bool exists = false;
                // The stream is opened only to read Length and is disposed when the block ends. A
                // stream that cannot report its length throws NotSupportedException here, which
                // lands in the catch below.
                using (Stream stream = searcher.GetDataStream(checksum))
                {
                    if (stream != null)
                    {
                        size = stream.Length;
                        exists = size > 0L;
                    }
                }

                var returnValue =
                    new LibraryDataMessageContract
                    {
                        Exists = exists,
                        Size = size
                    };

                return returnValue;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{7582AF50-1564-47EE-9E91-D1FC4F23133D}");
                // The error is logged under a GUID string used by this catch alone, then rethrown
                // with its original stack trace.
                throw;
            }
        }

        /// <summary>
        /// The stream is returned open because the reply is read from it after the method returns;
        /// with AutoDisposeParameters set, WCF disposes disposable parameters once the call
        /// completes.
        /// </summary>
        [OperationBehavior(AutoDisposeParameters = true)]
        Stream IFileDataService.GetLibraryData(Guid checksum)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var searcher = serviceProvider.GetService<IFileSearcher>();

                Stream stream = searcher.GetDataStream(checksum);
                if (stream == null)
                {
                    throw new FaultException<string>(
                        "Cannot find library data.",
                        "Cannot find library data.");
                }

                return stream;
            }
            catch (FaultException<string>)
            {
                // The fault raised above passes through unchanged and unlogged, so a missing
                // stream is not written to the error log as a failure.
                throw;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{83644213-0E00-4F42-987C-67754564C832}");
                throw;
            }
        }

        /// <summary>
        /// Exists and Size follow the same rule as GetLibraryDataInfo, but they are read from the
        /// cache at the location mapped from resolution. When no cache manager is available, the
        /// method returns null instead of a contract.
        /// </summary>
        LibraryDataMessageContract IFileDataService.GetLibraryCacheDataInfo(
            Guid checksum, FileResolutions resolution)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager = serviceProvider.GetService<ICacheDataManager>();
                if (manager == null)
                {
                    return null;
                }

                var location =
                    resolution.ConvertToDataLocation();
                long size = 0;
                bool exists = false;
                using (Stream stream =
                    manager.GetCacheData(checksum, location))
                {
                    if (stream != null)
                    {
                        size = stream.Length;
                        exists = size > 0L;
                    }
                }

                var returnValue =
                    new LibraryDataMessageContract
                    {
                        Exists = exists,
                        Size = size
                    };

                return returnValue;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{61D7A709-7E77-4CF8-B6D6-16F499C4EE68}");
                throw;
            }
        }

        [OperationBehavior(AutoDisposeParameters = true)]
        Stream IFileDataService.GetLibraryCacheData(
            Guid checksum, FileResolutions resolution)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager = serviceProvider.GetService<ICacheDataManager>();
                // Unlike GetLibraryCacheDataInfo, a missing cache manager is reported with the
                // same fault text as missing data, so the client cannot tell the two apart.
                if (manager == null)
                {
                    throw new FaultException<string>(
                        "Cannot find library cache data.",
                        "Cannot find library cache data.");
                }

                var location =
                    resolution.ConvertToDataLocation();
                Stream stream =
                    manager.GetCacheData(checksum, location);
                if (stream == null)
                {
                    throw new FaultException<string>(
                        "Cannot find library cache data.",
                        "Cannot find library cache data.");
                }


                return stream;
            }
            catch (FaultException<string>)
            {
                throw;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{98B7AA6E-EAB9-4694-8D16-3FC30B6EC93D}");
                throw;
            }
        }

        [OperationBehavior(AutoDisposeParameters = true)]
        void IFileDataService.SaveLibraryCacheData(
            LibraryDataMessage message)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                Stream stream = message.DataStream;
                Guid checksum = message.Checksum;
                long length = message.Length;
                // Resolution arrives as a string and goes through Enum.Parse, which accepts a
                // member name or a numeric string and throws ArgumentException for anything else.
                // Parsing runs before the manager lookup, so a bad value is logged even when no
                // manager exists.
                var location =
                    (Components.Controller.Database.DataLocations)
                    Enum.Parse(
                    typeof(Components.Controller.Database.DataLocations),
                    message.Resolution);
                var manager =
                    serviceProvider.GetService<
                    ICacheDataManager>();
                if (manager == null)
                {
                    return;
                }

                // WCF disposes the call's disposable parameters when the call ends, so
                // SaveCacheData must finish with the stream before it returns.
                manager.SaveCacheData(
                    stream, length, checksum, location);
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the client sees the save as completed even
                // when parsing or saving failed.
                var logger =
                    serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{11B9094A-608F-40C5-848A-B93C8BD23F46}");
            }
        }

        /// <summary>
        /// This does nothing when no cache manager is available, and errors are logged without
        /// reaching the client.
        /// </summary>
        void IFileDataService.CleanLibraryCacheData(Guid checksum)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<
                    ICacheDataManager>();
                if (manager == null)
                {
                    return;
                }

                manager.CleanCacheData(checksum);
            }
            catch (Exception ex)
            {
                var logger =
                    serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{3ABF1972-A561-454C-8691-54F46385995B}");
            }
        }


        #endregion
    }
}
