/*
 * Keeps a persistent set of integer ids mapped to strings, stored as one XML file per list Guid so
 * entries survive between runs. The static constructor picks a storage folder once per process:
 * shared application data, or the temp folder if that fails. It also deletes list files not
 * accessed for 14 days. Each instance builds its file path from its Guid and loads any existing
 * file. Public operations work on the in-memory DictionaryListXml inside an acquire/return pair on
 * accessToken, and each change rewrites the whole file through Save.
 */
using ElvaRiaPackageUtil.Log;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Serialization;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Upload.Components.Controller.Database
{
    public class DictionaryList : IDisposable
    {
        private bool disposed;

        /// <summary>
        /// Five days in ticks (5 × 864,000,000,000 = 4,320,000,000,000); the constructor turns it
        /// into the default ValidPeriod.
        /// </summary>
        private const long DEFAULT_EXPIRE_PERIOD = TimeSpan.TicksPerDay * 5;
        private const string LIST_FILE_EXTENSION = ".xml";
        private static string storageDirPath;

        /// <summary>
        /// Passed by reference to ThreadSafeAccessor around every public operation; the matching
        /// return sits in a finally block, so an exception inside an operation still returns the
        /// token.
        /// </summary>
        private int accessToken;

        /// <summary>
        /// Never null after the constructor, because Load falls back to a new empty instance when
        /// no file could be read.
        /// </summary>
        private DictionaryListXml dictionary;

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
        /// Also copies the name into the loaded data, but it reaches disk only with a later
        /// Initialize, Add, Remove or Reset that calls Save.
        /// </summary>
        public string Name { get { return name; } set { if (name != value) { name = value; dictionary.Name = name; } } }

        public TimeSpan ValidPeriod { get { return validPeriod; } set { if (validPeriod != value) { validPeriod = value; } } }

        public bool ThrowException { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Runs once before first use of the type. A file last accessed 15 days ago is deleted
        /// because 15 days exceeds the 14-day life span; one accessed 3 days ago is kept.
        /// </summary>
        static DictionaryList()
        {
            storageDirPath = GetStorageDirPath();

            var lifeSpan = new TimeSpan(14, 0, 0, 0);

            DeleteListFiles(storageDirPath, lifeSpan);
        }

        /// <summary>
        /// SetListId must set storageFilePath and id before Load reads the file or
        /// CreateNewDictionary stamps the id. ThrowException is still false during Load, so a
        /// corrupt file is deleted and replaced by an empty list instead of throwing.
        /// </summary>
        public DictionaryList(Guid id)
        {
            accessToken = 0;
            ThrowException = false;
            ValidPeriod = new TimeSpan(DEFAULT_EXPIRE_PERIOD);

            SetListId(id);

            Load();
        }

        ~DictionaryList()
        {
            Dispose(false);
        }

        #endregion

        #region Operations

        /// <summary>
        /// Replaces all contents and gives every item and TimeCreated the same UTC time, which
        /// restarts the expiry window. Keys are unique because they come from a Dictionary.
        /// </summary>
        public void Initialize(Dictionary<int, string> dictionary)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var timeNow = DateTime.UtcNow;

                this.dictionary = CreateNewDictionary();

                this.dictionary.Items = dictionary.Select(n => new DictionaryListXml.DictionaryListItemXml() { CreationTime = timeNow, Id = n.Key, Value = n.Value }).ToList();
                this.dictionary.TimeCreated = timeNow;

                Save();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// An id already present is left as it is: Add(3, "a") then Add(3, "b") keeps "a" and does
        /// not rewrite the file.
        /// </summary>
        public void Add(int id, string value)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = GetItemById(id);

                if (item == null)
                {
                    var timeNow = DateTime.UtcNow;
                    dictionary.Items.Add(new DictionaryListXml.DictionaryListItemXml() { CreationTime = timeNow, Id = id, Value = value });
                    dictionary.TimeModified = timeNow;
                    Save();
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Removing an absent id changes nothing and skips the file write.
        /// </summary>
        public void Remove(int id)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = GetItemById(id);

                if (item != null)
                {
                    var timeNow = DateTime.UtcNow;
                    dictionary.Items.Remove(item);
                    dictionary.TimeModified = timeNow;
                    Save();
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        public bool Contains(int id)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                var item = GetItemById(id);

                return (item != null);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Example: created at noon on day 0 with the default five days, this returns true from
        /// just after noon on day 5.
        /// </summary>
        public bool IsExpired()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                return (DateTime.UtcNow > dictionary.TimeCreated + validPeriod);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        /// <summary>
        /// Empties the items but keeps the Guid and Name, then saves. Unlike Initialize, it assigns
        /// no creation time.
        /// </summary>
        public void Reset()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                dictionary = CreateNewDictionary();

                Save();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        public Dictionary<int, string> GetValues()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref accessToken);

                // Returns a new Dictionary, so callers can change it without touching the stored
                // list. Ids are unique because Add skips existing ones.
                return dictionary.Items.ToDictionary(i => i.Id, i => i.Value);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessToken);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Uses a subfolder named after this type's full name under shared application data. If the
        /// IO test or the read/write permission check throws, it logs the failure and uses the same
        /// subfolder under the temp path, which is not checked again.
        /// </summary>
        private static string GetStorageDirPath()
        {
            var CommonDataDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);

            var SubDirName = "ElvaRia\\" + typeof(DictionaryList).FullName;

            var DirPath = Path.Combine(CommonDataDir, SubDirName);

            try
            {
                EnvironmentAnalyst.TestIoInFolder(DirPath);

                EnvironmentAnalyst.ValidateFilePermissionInFolder(DirPath, FileAccess.ReadWrite);
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Unable to use common application data directory for DictionaryList storage. Use user temporary data directory instead.", "{9CF77C20-8544-42FA-8EDE-0148CBA3C9A7}");

                DirPath = Path.Combine(Path.GetTempPath(), SubDirName);
            }

            return DirPath;
        }

        /// <summary>
        /// Returns at once if the folder does not exist yet. Only .xml files are considered, and
        /// their age is counted from the last access time, not from creation.
        /// </summary>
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

        private DictionaryListXml CreateNewDictionary()
        {
            return new DictionaryListXml() { Id = id, Name = name };
        }

        private DictionaryListXml.DictionaryListItemXml GetItemById(int id)
        {
            return dictionary.Items.FirstOrDefault(i => i.Id == id);
        }

        /// <summary>
        /// Creates the storage folder if needed, so a later Save can create the file in it.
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
        /// Reads with FileShare.ReadWrite, so the read does not block other handles. If reading or
        /// deserializing fails, the file is deleted so the next Save starts clean; the exception is
        /// rethrown only when ThrowException is set.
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
                        XmlSerializer serializer = new XmlSerializer(typeof(DictionaryListXml));

                        dictionary = (DictionaryListXml)serializer.Deserialize(stream);
                    }
                }
                catch
                {
                    CvFileController.DeleteFileIfExists(filePath);

                    if (ThrowException) throw;
                }
            }

            if (dictionary == null)
            {
                dictionary = CreateNewDictionary();
            }
        }

        /// <summary>
        /// FileMode.Create truncates the file and writes the whole list, and FileShare.None keeps
        /// other handles out during the write. With ThrowException false, a failed write is ignored
        /// and the in-memory change stays, so memory and disk can differ.
        /// </summary>
        private void Save()
        {
            var filePath = storageFilePath;
            try
            {
                using (var stream = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(DictionaryListXml));

                    serializer.Serialize(stream, dictionary);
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
