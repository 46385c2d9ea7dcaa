/*
 * Keeps a persistent set of long numbers in one XML file per list Guid. The storage folder is
 * chosen once per process, and stale files are pruned when the type is first used. Each instance
 * loads its file in the constructor, and every change rewrites the file in full. Membership is by
 * value, and every public operation except GetValues runs inside an acquire/return pair on
 * accessToken. Expiry compares the stored creation time plus ValidPeriod with the current UTC
 * time.
 */
using ElvaRiaPackageUtil.Log;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Upload.Components.Controller.Database
{
    public class NumberList : IDisposable
    {
        private bool disposed;

        /// <summary>
        /// Five days in ticks; the constructor uses it as the default ValidPeriod.
        /// </summary>
        private const long DEFAULT_EXPIRE_PERIOD = TimeSpan.TicksPerDay * 5;
        private const string LIST_FILE_EXTENSION = ".xml";

        private static string storageDirPath;

        private int accessToken;

        /// <summary>
        /// Never null after construction: Load falls back to an empty NumberListXml.
        /// </summary>
        private NumberListXml numbers;
        private Guid id;
        private string storageFilePath;

        private string name;

        private TimeSpan validPeriod;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            // Always dispose unmanaged resources here.

            disposed = (true);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Writes the name into the in-memory data only; it reaches disk with the next operation
        /// that saves.
        /// </summary>
        public string Name { get { return name; } set { if (name != value) { name = value; numbers.Name = name; } } }

        public TimeSpan ValidPeriod { get { return validPeriod; } set { if (validPeriod != value) { validPeriod = value; } } }

        public bool ThrowException { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Runs once before first use and deletes .xml files in the storage folder not accessed for
        /// 14 days. For example, a file last read 20 days ago is removed, and one read yesterday
        /// stays.
        /// </summary>
        static NumberList()
        {
            storageDirPath = GetStorageDirPath();

            var lifeSpan = new TimeSpan(14, 0, 0, 0);

            DeleteListFiles(storageDirPath, lifeSpan);
        }

        /// <summary>
        /// SetListId must run before Load, which reads storageFilePath. ThrowException is still
        /// false here, so a corrupt file is deleted and an empty list is used.
        /// </summary>
        public NumberList(Guid id)
        {
            accessToken = 0;
            ThrowException = false;
            ValidPeriod = new TimeSpan(DEFAULT_EXPIRE_PERIOD);

            SetListId(id);

            Load();
        }

        ~NumberList()
        {
            Dispose(false);
        }

        #endregion

        #region Operations

        /// <summary>
        /// Copies the input as given, duplicates included: Initialize with [5, 5] stores two
        /// entries, and one Remove(5) leaves one. All items and TimeCreated share one timestamp,
        /// which restarts the expiry window.
        /// </summary>
        public void Initialize(List<long> numbers)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var timeNow = DateTime.UtcNow;

                this.numbers = CreateNewNumbers();

                this.numbers.Numbers = numbers.Select(n => new NumberListXml.NumberListItemXml() { CreationTime = timeNow, Value = n }).ToList();
                this.numbers.TimeCreated = timeNow;

                Save();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// A number already present leaves both the list and the file unchanged.
        /// </summary>
        public void Add(long number)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = numbers.Numbers.FirstOrDefault(n => n.Value == number);

                if (item == null)
                {
                    var timeNow = DateTime.UtcNow;
                    numbers.Numbers.Add(new NumberListXml.NumberListItemXml() { CreationTime = timeNow, Value = number });
                    numbers.TimeModified = timeNow;
                    Save();
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Removes only the first matching entry; an absent number causes no write.
        /// </summary>
        public void Remove(long number)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = numbers.Numbers.FirstOrDefault(n => n.Value == number);

                if (item != null)
                {
                    var timeNow = DateTime.UtcNow;
                    numbers.Numbers.Remove(item);
                    numbers.TimeModified = timeNow;
                    Save();
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        public bool Contains(long number)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = numbers.Numbers.FirstOrDefault(n => n.Value == number);

                return (item != null);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        public bool IsExpired()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                // Example: with a ValidPeriod of 5 days and TimeCreated at 08:00 UTC on day 0,
                // this returns false until just after 08:00 on day 5.
                return (DateTime.UtcNow > numbers.TimeCreated + validPeriod);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Clears the numbers but keeps the Guid and Name. Unlike Initialize, it assigns no
        /// creation time.
        /// </summary>
        public void Reset()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                numbers = CreateNewNumbers();

                Save();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Returns a new list of the values in stored order; changing it does not affect the stored
        /// numbers.
        /// </summary>
        public List<long> GetValues()
        {
            return numbers.Numbers.Select(n => n.Value).ToList();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Tries a type-named subfolder of shared application data. If the IO or read/write check
        /// throws, it logs the failure and falls back to the same subfolder under the temp path.
        /// </summary>
        private static string GetStorageDirPath()
        {
            var CommonDataDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);

            var SubDirName = "ElvaRia\\" + typeof(NumberList).FullName;

            var DirPath = Path.Combine(CommonDataDir, SubDirName);

            try
            {
                EnvironmentAnalyst.TestIoInFolder(DirPath);

                EnvironmentAnalyst.ValidateFilePermissionInFolder(DirPath, FileAccess.ReadWrite);
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Unable to use common application data directory for NumberList storage. Use user temporary data directory instead.", "{C0A33245-AA42-471C-96C5-50D60EBC7D82}");

                DirPath = Path.Combine(Path.GetTempPath(), SubDirName);
            }

            return DirPath;
        }

        private static void DeleteListFiles(string dirPath, TimeSpan fileLifeSpan)
        {
            var dir = new DirectoryInfo(dirPath);

            if (!dir.Exists) return;

            var timeNow = DateTime.UtcNow;
            var files = dir.GetFiles("*" + LIST_FILE_EXTENSION);

            foreach (FileInfo file in files)
            {
                if (file.LastAccessTimeUtc + fileLifeSpan < timeNow)
                {
                    file.Delete();
                }
            }
        }

        private NumberListXml CreateNewNumbers()
        {
            return new NumberListXml() { Id = id, Name = name };
        }

        /// <summary>
        /// Creates the folder if needed, then fixes the file path and id that Load, Save and
        /// CreateNewNumbers rely on.
        /// </summary>
        private void SetListId(Guid id)
        {
            var fileName = id.ToUpper() + LIST_FILE_EXTENSION;

            var dirPath = storageDirPath;

            if (!Directory.Exists(dirPath)) Directory.CreateDirectory(dirPath);

            storageFilePath = Path.Combine(dirPath, fileName);

            this.id = id;
        }

        /// <summary>
        /// A failed read deletes the file, so a later Save writes it from scratch. The exception
        /// surfaces only if ThrowException is true.
        /// </summary>
        private void Load()
        {
            var filePath = storageFilePath;

            if (File.Exists(filePath))
            {
                try
                {
                    using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        XmlSerializer serializer = new XmlSerializer(typeof(NumberListXml));

                        numbers = (NumberListXml)serializer.Deserialize(stream);
                    }
                }
                catch
                {
                    CvFileController.DeleteFileIfExists(filePath);

                    if (ThrowException) throw;
                }
            }

            if (numbers == null)
            {
                numbers = CreateNewNumbers();
            }
        }

        /// <summary>
        /// Overwrites the whole file while holding it exclusively. With ThrowException false, a
        /// failed write is dropped and the in-memory list stays ahead of the disk.
        /// </summary>
        private void Save()
        {
            var filePath = storageFilePath;
            try
            {
                using (var stream = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(NumberListXml));

                    serializer.Serialize(stream, numbers);
                }
            }
            catch
            {
                if (ThrowException) throw;
            }
        }

        #endregion
    }
}
