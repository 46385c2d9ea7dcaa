/*
 * Keeps a per-user local record of which library records, and which of their files, have been
 * pushed to the remote home service, and drives those pushes. Sync state lives in XML under the
 * user's cache folder. One collective CvHomeData.xml is guarded by a global named mutex. One
 * Record_<id>.xml per record sits under CvHomeData\ and is guarded by a mutex whose name appends
 * the ID. Writers first drop duplicate entries for the ID, then update the entry in place or
 * insert a new one before the first larger ID; readers try the per-record file and fall back to
 * the collective file. SyncRecord compares the stored meta value, converts the package into the
 * service's Videos shape, sends it with one retry on network errors, and stores the new meta value
 * only after the service reports success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ElvaRia.Upload.Components.Controller.Database {

    /// <summary>
    /// Depends on inherited members it does not define: LoadXmlDocument, SaveXmlDocument,
    /// CreateXmlElement, ROOT_ELEMENT, BinaryDirPath and GetService. Construction fails unless the
    /// user, home admin and calculator services can all be resolved.
    /// </summary>
    public class RecordSyncManager : SyncManager {
      /// <summary>
      /// Wait time in milliseconds, assigned to every MutexAccessToken that either GetAccessToken
      /// overload creates.
      /// </summary>
      private const int ACQUIRE_MUTEX_TIMEOUT = 5000; // milliseconds
      /// <summary>
      /// Name of the mutex for the collective file; the "Global\" prefix makes a Windows named
      /// mutex visible across sessions. The per-record overload of GetAccessToken appends "_" and
      /// the ID to this name.
      /// </summary>
      private const string GLOBAL_MUTEX_ID = @"Global\{797584F1-8A3B-4567-8DA9-253C880DAAFC}";
      /// <summary>
      /// Element name of one record entry. Each entry has an ID child, plus MetaValue and SyncTime
      /// children and/or Data_&lt;location&gt; children that carry their values as attributes.
      /// </summary>
      private const string RECORD_INFO_ELEMENT = "CvLibraryRecord";
      private const string RECORD_ID_ELEMENT = "ID";
      private const string RECORD_META_VALUE_ELEMENT = "MetaValue";
      private const string RECORD_SYNC_TIME_ELEMENT = "SyncTime";
      /// <summary>
      /// Attribute on a Data_&lt;location&gt; element. SaveRecordFileSyncEligibleInfo writes "1"
      /// for not eligible and "0" for eligible; a missing attribute counts as eligible.
      /// </summary>
      private const string RECORD_SYNC_NOT_ELIGIBLE = "NotEligible";
      /// <summary>
      /// Prefix joined with location.ToString() to name the per-location child element inside a
      /// per-record entry.
      /// </summary>
      private const string RECORD_DATA_COLLECTION_PREFIX = "Data_";
      private const string SYNC_RECORD_XML = "CvHomeData.xml";
      private const string SYNC_RECORD_PREFIX = "Record_";
      /// <summary>
      /// Subfolder for per-record files. The trailing backslash is required because
      /// GetRecordXmlFilePath appends the file name by plain string formatting, not Path.Combine.
      /// </summary>
      private const string SYNC_RECORD_DIR = "CvHomeData\\";

      /// <summary>
      /// Copied from the OnlySendAsciiCharacters setting in the constructor. When true,
      /// GetContentForSync also runs RemoveNonAsciiEscape on every outgoing text field.
      /// </summary>
      bool sanitizeContent = false;

      public override string BinaryDirPath {
        get {
          return base.BinaryDirPath;
        }
        // Changing the directory recomputes both cached paths, so files written afterwards land
        // under the new location.
        set {
          base.BinaryDirPath = value;
          SetupUser(base.BinaryDirPath);
        }
      }

      /// <summary>
      /// Full path of the collective CvHomeData.xml for the current user, set by SetupUser.
      /// </summary>
      protected string SyncRecordXml { get; set; }

      /// <summary>
      /// Folder for per-record files, ending in a separator so a file name can be appended
      /// directly.
      /// </summary>
      protected string SyncRecordXmlDirPath { get; set; }

      /// <summary>
      /// Each required service is checked before any path is computed, and the first missing one
      /// raises a plain Exception. The paths are then built from the BinaryDirPath value the base
      /// constructor left behind.
      /// </summary>
      public RecordSyncManager(IServiceProvider parentProvider) : base(parentProvider) {
        if (this.GetService<CvHomeUser>() == null) {
          throw new Exception("no user info is provided.");
        }
        if (this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>() == null) {
          throw new Exception("no home service provider is provided.");
        }
        if (this.GetService<CvHomeCalculator>() == null) {
          throw new Exception("no home calculator service is provided.");
        }
        sanitizeContent = Properties.Settings.Default.OnlySendAsciiCharacters;
        SetupUser(base.BinaryDirPath);
      }

      private void SetupUser(string binaryDirPath) {
        CvHomeUser user = this.GetService<CvHomeUser>();
        string cacheDir = string.Format("{0}{1}{2}{3}", binaryDirPath, "Cache\\", user.UserName, System.IO.Path.DirectorySeparatorChar);
        SyncRecordXml = System.IO.Path.Combine(cacheDir, SYNC_RECORD_XML);
        SyncRecordXmlDirPath = System.IO.Path.Combine(cacheDir, SYNC_RECORD_DIR);
      }

      /// <summary>
      /// Loads the collective file through the inherited loader with a fresh global token. The
      /// token is disposed as soon as the load returns, so later edits to the document are not
      /// covered by it.
      /// </summary>
      protected void LoadRecordSyncXmlDocument(out System.Xml.XmlDocument syncXmlDoc, out System.Xml.XmlNamespaceManager nsMgr, out string prefix) {
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
          LoadXmlDocument(SyncRecordXml, accessToken, out syncXmlDoc, out nsMgr, out prefix);
        }
      }

      /// <summary>
      /// Counterpart of LoadRecordSyncXmlDocument: saves the given document to the collective file
      /// under a fresh global token that lives only for the save.
      /// </summary>
      protected void SaveRecordSyncXmlDocument(System.Xml.XmlDocument syncXmlDoc) {
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
          SaveXmlDocument(SyncRecordXml, accessToken, syncXmlDoc);
        }
      }

      /// <summary>
      /// Tries the per-record file first under that record's own mutex name. Only when that yields
      /// null does it read the collective file under the global name. The result is null when
      /// neither file has a MetaValue child for the ID.
      /// </summary>
      public string GetRecordSyncMetaValue(int id) {
        string xmlFilePath = null;
        string metaValue = null;

        xmlFilePath = GetRecordXmlFilePath(id);
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken(id)) {
          metaValue = GetRecordSyncMetaValue(id, xmlFilePath, accessToken);
        }
        if (metaValue == null) {
          xmlFilePath = SyncRecordXml;
          using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
            metaValue = GetRecordSyncMetaValue(id, xmlFilePath, accessToken);
          }
        }
        return metaValue;
      }

      /// <summary>
      /// Uses the same two-step fallback as GetRecordSyncMetaValue. The per-record lookup returns
      /// null when the stored MetaValue is missing or empty, so such an entry also triggers the
      /// collective lookup.
      /// </summary>
      protected ElvaRia.Upload.Components.Controller.Configuration.RecordSyncInfo GetRecordSyncInfo(int id) {
        ElvaRia.Upload.Components.Controller.Configuration.RecordSyncInfo syncInfo = null;
        string xmlFilePath = null;

        xmlFilePath = GetRecordXmlFilePath(id);
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken(id)) {
          syncInfo = GetRecordSyncInfo(id, xmlFilePath, accessToken);
        }
        if (syncInfo == null) {
          xmlFilePath = SyncRecordXml;
          using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
            syncInfo = GetRecordSyncInfo(id, xmlFilePath, accessToken);
          }
        }
        return syncInfo;
      }

      public bool IsRecordSync(int id, string metaValue) {
        string currentMetaValue = GetRecordSyncMetaValue(id);
        // An empty or missing stored value never counts as synced, even when the caller passes an
        // empty string. Otherwise the comparison is an exact ordinal string match, so "abc" vs
        // "ABC" returns false.
        if (string.IsNullOrEmpty(currentMetaValue) || currentMetaValue != metaValue) {
          return false;
        }
        return true;
      }

      public bool SaveRecordSyncInfo(int id, string metaValue) {
        try {
          // A non-positive ID or an empty meta value returns false without touching any file.
          if (id <= 0 || string.IsNullOrEmpty(metaValue)) {
            return false;
          }
          // The per-record file is written first and its failures propagate to the outer handlers.
          // The collective write is best-effort, so the return value reflects only the per-record
          // file.
          SaveRecordToIndividualXml(id, metaValue);
          try {
            SaveRecordToCollectiveXml(id, metaValue);
          } catch {
            // the collective file may be in use by another process; ignored
          }
        } catch (System.Threading.ThreadAbortException) {
          // Thread aborts are rethrown rather than turned into a false result.
          throw;
        } catch (Exception exception) {
          // Any other failure is logged under a fixed tag and reported as false.
          ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exception, null, "{D9C3E43C-74B0-4e30-A815-2957F7494C32}");
          return false;
        }
        return true;
      }

      public void RemoveRecordSyncInfo(System.Collections.Generic.List<int> recordIdList) {
        // The collective file is cleaned first, then each record's own file is deleted. With an
        // empty list, no files are deleted, but the collective pass still removes entries whose ID
        // is missing or not an integer.
        RemoveRecordFromCollectiveXml(recordIdList);
        foreach (int recordId in recordIdList) {
          RemoveRecordFromIndividualXml(recordId);
        }
      }

      public void RemoveRecordSyncInfo(int recordId) {
        // Wraps the single ID in a one-item list so the list overload handles both the collective
        // entry and the per-record file.
        System.Collections.Generic.List<int> recordIdList = new System.Collections.Generic.List<int>();
        recordIdList.Add(recordId);
        RemoveRecordSyncInfo(recordIdList);
      }

      /// <summary>
      /// Works on the collective file under the global mutex. Nothing is written, and no error is
      /// raised, when the mutex is neither acquired within 5000 ms nor overridden by the token's
      /// IgnoreTimeout.
      /// </summary>
      private void SaveRecordToCollectiveXml(int id, string metaValue) {
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
          bool mutexRequired = false;
          try {
            // mutexRequired is true only when WaitOne acquired the mutex, and the finally block
            // releases it only in that case.
            mutexRequired = accessToken.WaitOne();
            if (mutexRequired || accessToken.IgnoreTimeout) {
              string prefix = null;
              System.Xml.XmlDocument doc = null;
              System.Xml.XmlNamespaceManager nsMgr = null;
              string srcXmlFilePath = SyncRecordXml;

              // Removes extra entries for the same ID first, so the SelectSingleNode lookup below
              // always updates the single surviving entry.
              DeleteDuplicateRecords(id, srcXmlFilePath, accessToken);

              LoadXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);

              System.Xml.XmlElement docElement = doc.DocumentElement;
              // For id 42 the expression reads "/p:R/p:CvLibraryRecord[p:ID=42]", where p is the
              // loaded prefix and R is ROOT_ELEMENT. XPath converts the ID text to a number for
              // the comparison.
              string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
              System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;

              // For an existing entry, MetaValue and SyncTime children are reused when present and
              // created when absent, then both are overwritten.
              if (element != null) {
                System.Xml.XmlElement metaValueElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_META_VALUE_ELEMENT), nsMgr) as System.Xml.XmlElement;
                if (metaValueElement == null) {
                  metaValueElement = CreateXmlElement(doc, element, RECORD_META_VALUE_ELEMENT);
                }
                metaValueElement.InnerText = metaValue;
                System.Xml.XmlElement syncTimeElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_SYNC_TIME_ELEMENT), nsMgr) as System.Xml.XmlElement;
                if (syncTimeElement == null) {
                  syncTimeElement = CreateXmlElement(doc, element, RECORD_SYNC_TIME_ELEMENT);
                }
                // The sync time is stored as DateTime.Now.Ticks, which counts local time in
                // 100-nanosecond units. GetRecordSyncInfo reads it back with long.TryParse.
                syncTimeElement.InnerText = DateTime.Now.Ticks.ToString();
              } else {
                // The new entry is created in the document element's namespace so the prefixed
                // XPath lookups can find it later.
                element = doc.CreateElement(RECORD_INFO_ELEMENT, doc.DocumentElement.NamespaceURI);

                CreateXmlElement(doc, element, RECORD_ID_ELEMENT).InnerText = id.ToString();
                CreateXmlElement(doc, element, RECORD_META_VALUE_ELEMENT).InnerText = metaValue;
                CreateXmlElement(doc, element, RECORD_SYNC_TIME_ELEMENT).InnerText = DateTime.Now.Ticks.ToString();

                // Finds the first entry with a larger ID, compared numerically. With IDs 3, 7 and
                // 12, inserting 9 goes before 12, and inserting 20 finds nothing and is appended.
                // An already ascending file therefore stays ascending.
                xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}>{4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
                System.Xml.XmlElement nearestElement = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;

                if (nearestElement == null) {
                  docElement.AppendChild(element);
                } else {
                  docElement.InsertBefore(element, nearestElement);
                }
              }

              // The save happens while the mutex is still held, so another writer cannot
              // interleave between load and save.
              SaveXmlDocument(srcXmlFilePath, accessToken, doc);
            }
          } catch (Exception exception) {
            throw exception;
          }
          finally {
            // Releases only a mutex this call actually acquired.
            if (mutexRequired) {
              accessToken.ReleaseMutex();
            }
          }
        }
      }

      /// <summary>
      /// Failures inside are logged under the same tag as SaveRecordSyncInfo and not rethrown,
      /// except thread aborts. A missing file, or one that TryLoadingXmlDocument cannot load,
      /// leaves everything unchanged.
      /// </summary>
      private void RemoveRecordFromCollectiveXml(System.Collections.Generic.List<int> recordIdList) {
        try {
          string srcXmlFilePath = this.SyncRecordXml;
          if (!System.IO.File.Exists(srcXmlFilePath)) {
            return;
          }
          using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken()) {
            string prefix = null;
            System.Xml.XmlDocument doc = null;
            System.Xml.XmlNamespaceManager nsMgr = null;
            bool mutexRequired = false;

            try {
              mutexRequired = accessToken.WaitOne();
              if (mutexRequired || accessToken.IgnoreTimeout) {
                if (ElvaRia.Upload.Components.Controller.Files.XmlFileReader.TryLoadingXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix)) {
                  System.Xml.XmlElement docElement = doc.DocumentElement;
                  bool modified = false;
                  string xpathExpr = null;
                  // A single ID is filtered directly in XPath. For several IDs every entry is
                  // selected and filtered in the loop with recordIdList.Contains.
                  if (recordIdList.Count == 1) {
                    xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, recordIdList[0]);
                  } else {
                    xpathExpr = string.Format("/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT);
                  }

                  // The matches are copied into a list first, so removing the elements it found
                  // during the loop does not skip entries.
                  foreach (System.Xml.XmlElement element in doc.SelectNodes(xpathExpr, nsMgr).Cast<System.Xml.XmlElement>().ToList()) {
                    int id = 0;
                    System.Xml.XmlElement idElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_ID_ELEMENT), nsMgr) as System.Xml.XmlElement;
                    // An entry with a valid ID is removed only if that ID is listed.
                    if (idElement != null && idElement.InnerText != null && int.TryParse(idElement.InnerText, out id)) {
                      if (recordIdList.Contains(id)) {
                        docElement.RemoveChild(element);
                        modified = true;
                      }
                    } else {
                      // An entry whose ID child is missing or not an integer is always removed,
                      // whatever the list contains.
                      docElement.RemoveChild(element);
                      modified = true;
                    }
                  }

                  // The file is rewritten only when at least one entry was removed.
                  if (modified) {
                    SaveXmlDocument(srcXmlFilePath, accessToken, doc);
                  }
                }
              }
            } catch (Exception exception) {
              throw exception;
            }
            finally {
              if (mutexRequired) {
                accessToken.ReleaseMutex();
              }
            }
          }
        } catch (System.Threading.ThreadAbortException threadAbortException) {
          // Thread aborts are let through; every other failure is logged below and swallowed.
          throw threadAbortException;
        } catch (System.Exception e) {
          ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(e, null, "{D9C3E43C-74B0-4e30-A815-2957F7494C32}");
        }
      }

      /// <summary>
      /// Returns true only when the Data_&lt;location&gt; element in the per-record file has a
      /// MetaValue attribute equal to the freshly computed checksum hash. A non-positive ID or an
      /// empty checksum array throws instead of returning false.
      /// </summary>
      public bool IsRecordFileSync(int id, string[] checksums, DataLocations location) {
        if (id <= 0) {
          throw new System.Exception("ID must be positive.");
        }
        if (checksums == null || checksums.Length == 0) {
          throw new System.Exception("No checksum is provided.");
        }
        string metaValue = GetFileSyncMetaValue(checksums, location);
        var locationData = GetRecordLocationData(id, checksums, location);
        return locationData != null && locationData.ContainsKey(RECORD_META_VALUE_ELEMENT) && locationData[RECORD_META_VALUE_ELEMENT] == metaValue;
      }

      /// <summary>
      /// Answers true unless the stored flag is a positive number and the stored hash equals the
      /// current one. For example, NotEligible="1" with an unchanged checksum list returns false.
      /// If any checksum changes, the hash differs and the record becomes eligible again.
      /// </summary>
      public bool IsRecordFileEligibleForSync(int id, string[] checksums, DataLocations location) {
        if (id <= 0) {
          throw new System.Exception("ID must be positive.");
        }
        if (checksums == null || checksums.Length == 0) {
          throw new System.Exception("No checksum is provided.");
        }

        string metaValue = GetFileSyncMetaValue(checksums, location);
        var locationData = GetRecordLocationData(id, checksums, location);
        // No per-record entry, no Data_<location> element, or no flag attribute all count as
        // eligible.
        if (locationData == null || locationData.ContainsKey(RECORD_SYNC_NOT_ELIGIBLE) == false) {
          return true; // by default, eligible
        }

        string syncNotEligibleValue = locationData[RECORD_SYNC_NOT_ELIGIBLE];
        int syncNotEligible = 0;
        // An empty or non-numeric flag is treated as eligible rather than raising an error.
        if (string.IsNullOrEmpty(syncNotEligibleValue) || !int.TryParse(syncNotEligibleValue, out syncNotEligible)) { // on error
          return true;
        }

        if (syncNotEligible <= 0) {
          return true;
        }

        if (locationData.ContainsKey(RECORD_META_VALUE_ELEMENT) && locationData[RECORD_META_VALUE_ELEMENT] == metaValue) {
          return false; // not eligible for sync
        }

        return true; // eligible, even thought syncNotEligible, but different input file(s), maybe updated.
      }

      /// <summary>
      /// Builds the element name from the location and returns all of its attributes from the
      /// per-record file. The dictionary may hold MetaValue, NotEligible and SyncTime; it is empty,
      /// never null, when nothing is stored.
      /// </summary>
      private System.Collections.Generic.Dictionary<string,string> GetRecordLocationData(int id, string[] checksums, DataLocations location) {
        string name = string.Format("{0}{1}", RECORD_DATA_COLLECTION_PREFIX, location.ToString());
        return this.GetRecordAttributesFromIndividualXml(id, name);
      }

      /// <summary>
      /// Stores the current checksum hash as the MetaValue attribute plus a fresh SyncTime. An
      /// existing NotEligible attribute is kept, because only the keys passed in are overwritten.
      /// </summary>
      public void SaveRecordFileSyncInfo(int id, string[] checksums, DataLocations location) {
        if (id <= 0) {
          throw new System.Exception("ID must be positive.");
        }
        if (checksums == null || checksums.Length == 0) {
          throw new System.Exception("No checksum is provided.");
        }
        string name = string.Format("{0}{1}", RECORD_DATA_COLLECTION_PREFIX, location.ToString());
        string metaValue = GetFileSyncMetaValue(checksums, location);
        var data = new System.Collections.Generic.Dictionary<string, string>();
        data.Add(RECORD_META_VALUE_ELEMENT, metaValue);
        SaveRecordToIndividualXml(id, name, data);
      }

      public void SaveRecordFileSyncEligibleInfo(int id, string[] checksums, DataLocations location, bool eligible) {
        if (id <= 0) {
          throw new System.Exception("ID must be positive.");
        }
        if (checksums == null || checksums.Length == 0) {
          throw new System.Exception("No checksum is provided.");
        }
        string name = string.Format("{0}{1}", RECORD_DATA_COLLECTION_PREFIX, location.ToString());
        string metaValue = GetFileSyncMetaValue(checksums, location);
        var data = new System.Collections.Generic.Dictionary<string, string>();
        data.Add(RECORD_META_VALUE_ELEMENT, metaValue);
        // true is written as "0" and false as "1". After false, IsRecordFileEligibleForSync
        // answers false until the checksum hash for this location changes.
        int syncNotEligible = eligible ? 0 : 1;
        data.Add(RECORD_SYNC_NOT_ELIGIBLE, syncNotEligible.ToString());
        SaveRecordToIndividualXml(id, name, data);
      }

      /// <summary>
      /// Concatenates each checksum with the location and hashes the result. For ["a1","b2"] and a
      /// location whose ToString() is "L", the hashed input is "a1,L|b2,L|". The order of checksums
      /// therefore changes the value.
      /// </summary>
      private string GetFileSyncMetaValue(string[] checksums, DataLocations location) {
        string metaValue = string.Empty;

        var input = new System.Text.StringBuilder();
        CvHomeCalculator calculator = this.GetService<CvHomeCalculator>();
        foreach (string checksum in checksums) {
          input.Append(checksum);
          input.Append(",");
          input.Append(location.ToString());
          input.Append("|");
        }
        metaValue = calculator.Md5CalcStr(input.ToString());
        return metaValue;
      }

      /// <summary>
      /// Runs with a token the caller already holds. It loads the file, keeps the first entry for
      /// the ID in document order, removes the rest, and saves only if something was removed. Any
      /// exception is logged under its own tag and swallowed, so the caller's load and write still
      /// go ahead.
      /// </summary>
      private void DeleteDuplicateRecords(int id, string srcXmlFilePath, ElvaRia.Upload.Components.Data.MutexAccessToken accessToken) {
        bool mutexRequired = false;
        try {
          if (mutexRequired || accessToken.IgnoreTimeout) {
            string prefix = null;
            System.Xml.XmlDocument doc = null;
            System.Xml.XmlNamespaceManager nsMgr = null;
            if (ElvaRia.Upload.Components.Controller.Files.XmlFileReader.TryLoadingXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix)) {
              string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
              bool modified = false;
              System.Xml.XmlNodeList nodes = doc.SelectNodes(xpathExpr, nsMgr);
              if (nodes != null && nodes.Count > 0) {
                // The loop starts at index 1, so the first match is kept and every later match for
                // the same ID is removed.
                for (int i = 1; i < nodes.Count; i++) {
                  doc.DocumentElement.RemoveChild(nodes[i]);
                  modified = true;
                }
              }

              if (modified) {
                SaveXmlDocument(srcXmlFilePath, accessToken, doc);
              }
            }
          } else {
            // This message is logged by the catch below rather than reaching the caller.
            throw new System.Exception(string.Format("Cannot require access token to DeleteDuplicateRecords. Record: {0}; File: {1}", id, srcXmlFilePath));
          }
        } catch (Exception e) {
          ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(e, null, "{468E33F7-8092-48AB-8A13-0DDDCDCC32EC}");
        }
        finally {
          if (mutexRequired) {
            accessToken.ReleaseMutex();
          }
        }
      }

      private static ElvaRia.Upload.Components.Data.MutexAccessToken GetAccessToken() {
        // Each call builds a new token on the global name with the 5000 ms timeout. Callers
        // dispose it through a using block.
        return new ElvaRia.Upload.Components.Data.MutexAccessToken(GLOBAL_MUTEX_ID) {
          MillisecondTimeout = ACQUIRE_MUTEX_TIMEOUT
        };
      }

      private static ElvaRia.Upload.Components.Data.MutexAccessToken GetAccessToken(int id) {
        // For id 42 the name is GLOBAL_MUTEX_ID followed by "_42". Different records therefore
        // lock under different names, distinct from the collective file's name.
        return new ElvaRia.Upload.Components.Data.MutexAccessToken(string.Format("{0}_{1}", GLOBAL_MUTEX_ID, id)) {
          MillisecondTimeout = ACQUIRE_MUTEX_TIMEOUT
        };
      }


      /// <summary>
      /// Does not call WaitOne itself; the token is only handed to TryLoadingXmlDocument. Returns
      /// null when the file cannot be loaded, has no entry for the ID, or the entry has no
      /// MetaValue child. An empty MetaValue element comes back as an empty string.
      /// </summary>
      private string GetRecordSyncMetaValue(int id, string srcXmlFilePath, ElvaRia.Upload.Components.Data.MutexAccessToken accessToken) {
        string prefix = null;
        System.Xml.XmlDocument doc = null;
        System.Xml.XmlNamespaceManager nsMgr = null;
        ElvaRia.Upload.Components.Controller.Files.XmlFileReader.TryLoadingXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);
        if (doc == null) {
          return null;
        }

        string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
        System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;
        if (element != null) {
          System.Xml.XmlElement metaValueElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_META_VALUE_ELEMENT), nsMgr) as System.Xml.XmlElement;
          if (metaValueElement != null) {
            return metaValueElement.InnerText;
          }
        }
        return null;
      }

      /// <summary>
      /// A missing or unparsable SyncTime leaves the time at 0. The result is null whenever
      /// MetaValue is missing or empty, even if a SyncTime exists.
      /// </summary>
      private ElvaRia.Upload.Components.Controller.Configuration.RecordSyncInfo GetRecordSyncInfo(int id, string srcXmlFilePath, ElvaRia.Upload.Components.Data.MutexAccessToken accessToken) {
        string prefix = null;
        System.Xml.XmlDocument doc = null;
        System.Xml.XmlNamespaceManager nsMgr = null;
        ElvaRia.Upload.Components.Controller.Files.XmlFileReader.TryLoadingXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);
        if (doc == null) {
          return null;
        }

        string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
        System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;

        long syncTime = 0;
        string metaValue = null;

        if (element != null) {
          System.Xml.XmlElement metaValueElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_META_VALUE_ELEMENT), nsMgr) as System.Xml.XmlElement;
          if (metaValueElement != null) {
            metaValue = metaValueElement.InnerText;
          }

          System.Xml.XmlElement syncTimeElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_SYNC_TIME_ELEMENT), nsMgr) as System.Xml.XmlElement;
          if (syncTimeElement != null) {
            long.TryParse(syncTimeElement.InnerText, out syncTime);
          }
        }

        ElvaRia.Upload.Components.Controller.Configuration.RecordSyncInfo syncInfo = null;
        if (!string.IsNullOrEmpty(metaValue)) {
          syncInfo = new ElvaRia.Upload.Components.Controller.Configuration.RecordSyncInfo {
            ID = id,
            MetaValue = metaValue,
            SyncTime = syncTime
          };
        }
        return syncInfo;
      }

      /// <summary>
      /// The record's GUID comes from the calculator's CalculateRecordChecksum, and any exception
      /// it throws reaches the caller.
      /// </summary>
      public System.Guid GetVideoGuid(int id) {
        CvHomeCalculator calculator = this.GetService<CvHomeCalculator>();
        return calculator.CalculateRecordChecksum(id);
      }

      /// <summary>
      /// Records whose checksum fails are logged and skipped. The returned list can therefore be
      /// shorter than ids, and its positions need not line up with them.
      /// </summary>
      public System.Collections.Generic.List<System.Guid> GetVideoGuid(System.Collections.Generic.List<int> ids) {
        System.Collections.Generic.List<System.Guid> guidList = new System.Collections.Generic.List<System.Guid>();

        CvHomeCalculator calculator = this.GetService<CvHomeCalculator>();
        foreach (int id in ids) {
          try {
            System.Guid guid = calculator.CalculateRecordChecksum(id);
            guidList.Add(guid);
          } catch (Exception exception) {
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exception, string.Format("Failed to generate video record checksum for the video - {0}", id), "{82672ACA-9AE0-44DE-BAF5-1CFFA5C3C09A}");
          }
        }

        return guidList;
      }

      /// <summary>
      /// Returns the record checksum only when the remote service confirms the add. It returns
      /// Guid.Empty for a null package, a missing chapter or audio checksum, a package that
      /// converts to no video element, or a failed or unconfirmed call.
      /// </summary>
      public System.Guid SyncRecordToRemoteDatabase(ElvaRiaPackageUtil.ClkPackage clkPkg) {
        System.Guid guid = System.Guid.Empty;
        if (clkPkg == null) {
          return System.Guid.Empty;
        }

        System.Guid checksum = GetVideoGuid(clkPkg.ID);

        // When a category ID is set but no title is loaded, the category is read from the
        // package's own database file. The result replaces clkPkg.Category on the caller's object.
        if (clkPkg.CategoryID > 0) {
          string title = clkPkg.Category?.Title;
          if (string.IsNullOrEmpty(title)) {
            using (ElvaRiaPackageUtil.CvdbReader cvdbReader = new ElvaRiaPackageUtil.CvdbReader(clkPkg.DatabasePath)) {
              clkPkg.Category = cvdbReader.GetCategoryInfo(clkPkg.CategoryID, true);
            }
          }
        }

        if (clkPkg.Package_Type == ElvaRiaPackageUtil.ClkPackage.ObjectType.OT_VIDEO) {
          // Video chapters are checked with IsNullOrEmpty; the audio branch below uses
          // IsNullOrWhiteSpace, so blank audio checksums are also rejected.
          if (clkPkg.Chapters.Any(c => string.IsNullOrEmpty(c.Checksum))) {
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(new System.ArgumentException("The video has a chapter that is missing checksum info."), string.Format("The video is skipped for this manual synchronization, but it will be recalculated for the missing chapter checksum and re-synchronized to online during ElvaRia Online Upload Service process. Title: {0}", clkPkg.Title), "{FEC72770-91C1-4191-AC7D-F1EF614CEE13}");
            return guid;
          }
        } else if (clkPkg.Package_Type == ElvaRiaPackageUtil.ClkPackage.ObjectType.OT_AUDIO) {
          if (clkPkg.Audios.Any(c => string.IsNullOrWhiteSpace(c.Checksum))) {
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(new System.ArgumentException("The audio has a chapter that is missing checksum info."), string.Format("The audio is skipped for this manual synchronization, but it will be recalculated for the missing chapter checksum and re-synchronized to online during ElvaRia Online Upload Service process. Title: {0}", clkPkg.Title), "{B06067F4-D9D1-430C-A609-00E6E81D8982}");
            return guid;
          }
        }

        // A one-item list reuses the batch converter. Every converted element gets this one
        // checksum.
        System.Collections.Generic.List<ElvaRiaPackageUtil.ClkPackage> clkPkgList = new System.Collections.Generic.List<ElvaRiaPackageUtil.ClkPackage>(1) { clkPkg };
        ElvaRia.Upload.Components.au.com.elvaria.home.Videos vidoes = TransferToSyncRecordList(checksum, clkPkgList);
        // The converter yields no element when it skips the package, as it does for
        // IsDiscoveryEducationContent, or when conversion throws. In that case the service is not
        // called and Guid.Empty is returned.
        if (vidoes != null && vidoes.VideoElements != null && vidoes.VideoElements.Length > 0) {
          bool serviceUpdated = false;
          CvHomeUser user = this.GetService<CvHomeUser>();
          ElvaRia.Upload.Components.Net.CvHomeAdmin homeService = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
          try {
            // Only a WebException triggers the single retry; any other exception from the service
            // propagates to the caller.
            serviceUpdated = homeService.SyncLybraryServerDbAddVideos(user.UserName, user.Password, vidoes);
          } catch (System.Net.WebException webException) {
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(webException, string.Format("There is network error while synchronizing the video [{0}] to online. Attempting to try again...", clkPkg.Title), "{D8FB339A-D654-491E-8C2C-801D82E749C8}");

            // try one more times ....
            try {
              serviceUpdated = homeService.SyncLybraryServerDbAddVideos(user.UserName, user.Password, vidoes);
            } catch (System.Net.WebException webException2) {
              ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(webException2, string.Format("The second attempt to synchronize the video [{0}] to online fails due to the network error. The video is skipped for this manual synchronisation.", clkPkg.Title), "{091F26CF-4612-489E-BCD7-4C9944E6505C}");
            }
          }

          // A false return, including when both attempts failed, is logged with the user name,
          // title and checksum.
          if (serviceUpdated) {
            guid = checksum;
          } else {
            string message = string.Format("Cannot sync record with the remote database. User: {0}; Video: {1}; Checksum: {2}", user.UserName, vidoes.VideoElements[0].Summary.Title, checksum.ToString());
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, message, "{12359BFF-76F7-431d-84B6-95007B2093FD}");
          }
        }
        return guid;
      }

      [Obsolete("For clear indication, use SyncRecord(ClkPackage clkPkg, bool resync).")]
      public System.Guid SyncRecord(ElvaRiaPackageUtil.ClkPackage clkPkg) {
        return this.SyncRecord(clkPkg, false);
      }

      /// <summary>
      /// With resync false, a record whose stored meta value already matches returns its checksum
      /// without any network call. Otherwise the package is sent, and the meta value is stored only
      /// when the returned GUID equals the record's checksum.
      /// </summary>
      public System.Guid SyncRecord(ElvaRiaPackageUtil.ClkPackage clkPkg, bool resync) {
        string metaValue = clkPkg.MetaValue;
        System.Guid checksum = this.GetVideoGuid(clkPkg.ID);
        if (!resync && this.IsRecordSync(clkPkg.ID, metaValue)) {
          return checksum;
        }
        System.Guid syncGuid = this.SyncRecordToRemoteDatabase(clkPkg);
        if (syncGuid == checksum) {
          // The save result is ignored. If the local write fails, the next call without resync
          // will see no match and send the record again.
          this.SaveRecordSyncInfo(clkPkg.ID, metaValue);
          return syncGuid;
        }

        // Guid.Empty signals that the remote push did not succeed.
        return System.Guid.Empty;
      }

      /// <summary>
      /// Returns the IDs found in the collective file but absent from libraryRecordIDList. They are
      /// returned even when the remote delete fails, so the return value alone does not show
      /// whether anything was removed.
      /// </summary>
      public System.Collections.Generic.List<int> SyncDeletedRecords(System.Collections.Generic.List<int> libraryRecordIDList) {
        // compare records between local sync record xml and local history record xml,
        // remove records from the sync (collective) xml if no object exists in the history xml, notify remote that video(s) should be deleted
        System.Collections.Generic.List<int> removedIDList = new System.Collections.Generic.List<int>();

        string prefix = null;
        System.Xml.XmlDocument syncDoc = null;
        System.Xml.XmlNamespaceManager syncDocNSMgr = null;
        // Loaded with a null token, so this read takes no mutex.
        LoadXmlDocument(SyncRecordXml, null, out syncDoc, out syncDocNSMgr, out prefix);

        if (syncDoc == null) {
          return removedIDList;
        }

        string xpathExpr = string.Format("/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT);
        foreach (System.Xml.XmlElement element in syncDoc.SelectNodes(xpathExpr, syncDocNSMgr)) {
          int id = 0;
          System.Xml.XmlElement idElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_ID_ELEMENT), syncDocNSMgr) as System.Xml.XmlElement;
          // Entries with a missing or unparsable ID are never reported as deleted.
          if (idElement != null && !string.IsNullOrEmpty(idElement.InnerText) && int.TryParse(idElement.InnerText, out id) && !libraryRecordIDList.Contains(id)) {
            removedIDList.Add(id);
          }
        }

        if (removedIDList.Count == 0) {
          return removedIDList;
        }

        System.Collections.Generic.List<System.Guid> guidList = this.GetVideoGuid(removedIDList);

        CvHomeUser user = this.GetService<CvHomeUser>();
        ElvaRia.Upload.Components.Net.CvHomeAdmin homeService = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
        // guidList can be shorter than removedIDList when checksum calculation failed for some
        // IDs. The local entries and per-record files are removed only after the service returns
        // true.
        if (homeService.SyncLybraryServerDbDeleteVideosById(user.UserName, user.Password, guidList.ToArray())) {
          RemoveRecordSyncInfo(removedIDList);
        } else {
          ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, "Remote server cannot update the deleted video list.", "{253DA7ED-BD09-4A02-9A56-1B21885A6973}");
        }

        return removedIDList;
      }

      /// <summary>
      /// Returns false for a null or non-positive category or a null list. An empty list still
      /// calls the service, with an empty checksum array.
      /// </summary>
      public bool SyncUpdatedCategoryWithVideo(ElvaRiaPackageUtil.CvCategory category, System.Collections.Generic.List<int> categoryVideoList) {
        if (category == null || category.ID <= 0 || categoryVideoList == null) {
          return false;
        }

        ElvaRia.Upload.Components.au.com.elvaria.home.Category providtCategory = CategorySyncManager.TransferToSyncCategory(category);
        System.Collections.Generic.List<System.Guid> checksumList = this.GetVideoGuid(categoryVideoList);

        CvHomeUser user = this.GetService<CvHomeUser>();
        ElvaRia.Upload.Components.Net.CvHomeAdmin homeService = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
        return homeService.SyncLybraryServerDbMovedVideos(user.UserName, user.Password, providtCategory, checksumList.ToArray());
      }

      /// <summary>
      /// Converts each package into the service's Video shape, passing every text field through
      /// GetContentForSync. All elements receive the same videoGuid, so callers pass a one-item
      /// list. Returns null only for a null or empty list.
      /// </summary>
      private ElvaRia.Upload.Components.au.com.elvaria.home.Videos TransferToSyncRecordList(System.Guid videoGuid, System.Collections.Generic.List<ElvaRiaPackageUtil.ClkPackage> clkPkgList) {
        if (clkPkgList == null || clkPkgList.Count == 0) {
          return null;
        }

        ElvaRia.Upload.Components.au.com.elvaria.home.Videos syncVideoCollection = new ElvaRia.Upload.Components.au.com.elvaria.home.Videos();
        System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.Video> videoList = new System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.Video>(clkPkgList.Count);

        foreach (ElvaRiaPackageUtil.ClkPackage clkPkg in clkPkgList) {
          try {
            // Packages flagged IsDiscoveryEducationContent are left out of the batch without any
            // log entry.
            if (clkPkg.IsDiscoveryEducationContent) {
              continue;
            }

            ElvaRia.Upload.Components.au.com.elvaria.home.Video syncVideoRecord = new ElvaRia.Upload.Components.au.com.elvaria.home.Video();
            System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter> syncVideoChapterList = new System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter>();
            System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.Resource> syncResourceList = new System.Collections.Generic.List<ElvaRia.Upload.Components.au.com.elvaria.home.Resource>(clkPkg.Resources.Count);
            syncVideoRecord.LocalId = clkPkg.ID;
            syncVideoRecord.Attributes = new ElvaRia.Upload.Components.au.com.elvaria.home.VideoAttributes();
            syncVideoRecord.Attributes.Attributes = clkPkg.Attributes.ToString();
            // The cover image is sent as its title joined directly with its extension.
            syncVideoRecord.Attributes.Image = this.GetContentForSync(clkPkg.CoverImage.Title + clkPkg.CoverImage.Extension);
            syncVideoRecord.Attributes.ObjectType = ((int)clkPkg.Package_Type).ToString();
            syncVideoRecord.Attributes.Permission = clkPkg.PermissionValue.ToString();
            syncVideoRecord.Attributes.Source = this.GetContentForSync(clkPkg.Source);
            syncVideoRecord.Attributes.Url = this.GetContentForSync(clkPkg.SourceUrl);
            // Without a loaded Category object, the category is built from the ID alone.
            if (clkPkg.Category == null) {
              syncVideoRecord.Category = CategorySyncManager.TransferToSyncCategory(clkPkg.CategoryID);
            } else {
              syncVideoRecord.Category = CategorySyncManager.TransferToSyncCategory(clkPkg.Category);
            }

            if (clkPkg.Tags != null && clkPkg.Tags.Count > 0) {
              syncVideoRecord.Tags = new ElvaRia.Upload.Components.au.com.elvaria.home.Tag[clkPkg.Tags.Count];
              for (int i = 0; i < clkPkg.Tags.Count; i++) {
                syncVideoRecord.Tags[i] = new ElvaRia.Upload.Components.au.com.elvaria.home.Tag();
                syncVideoRecord.Tags[i].Title = this.GetContentForSync(clkPkg.Tags[i].Name);
              }
            } else {
              // An empty array is sent instead of null when the package has no tags.
              syncVideoRecord.Tags = new ElvaRia.Upload.Components.au.com.elvaria.home.Tag[0];
            }

            // chapters
            if (clkPkg.Package_Type == ElvaRiaPackageUtil.ClkPackage.ObjectType.OT_VIDEO) {
              foreach (ElvaRiaPackageUtil.ClkPackage.Chapter videoChapter in clkPkg.Chapters) {
                ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter syncVideoChapter = new ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter {
                  Id = videoChapter.ID.ToString(),
                  Chapter = videoChapter.Number,
                  Checksum = videoChapter.Checksum,
                  FileSize = (int)videoChapter.Size,
                  FileType = videoChapter.Extension,
                  Permission = videoChapter.Permission,
                  Status = string.Empty,
                  Thumbnail = string.Empty,
                  Time = videoChapter.Time,
                  Title = this.GetContentForSync(videoChapter.Title)
                };
                syncVideoChapterList.Add(syncVideoChapter);
              }
            } else if (clkPkg.Package_Type == ElvaRiaPackageUtil.ClkPackage.ObjectType.OT_AUDIO) {
              foreach (ElvaRiaPackageUtil.ClkPackage.Audio videoAudio in clkPkg.Audios) {
                ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter syncVideoChapter = new ElvaRia.Upload.Components.au.com.elvaria.home.VideoChapter {
                  Id = videoAudio.ID.ToString(),
                  Chapter = videoAudio.Number,
                  Checksum = videoAudio.Checksum,
                  FileSize = (int)videoAudio.Size,
                  FileType = videoAudio.Extension,
                  Permission = videoAudio.Permission,
                  Status = string.Empty,
                  Thumbnail = string.Empty,
                  Time = videoAudio.Time,
                  Title = this.GetContentForSync(videoAudio.Title)
                };
                syncVideoChapterList.Add(syncVideoChapter);
              }
            }
            syncVideoRecord.Chapters = syncVideoChapterList.ToArray();
            syncVideoRecord.Checksum = videoGuid;

            syncVideoRecord.Production = new ElvaRia.Upload.Components.au.com.elvaria.home.ProductionInfo();
            syncVideoRecord.Production.Code = this.GetContentForSync(clkPkg.Identifier);
            syncVideoRecord.Production.Copyright = this.GetContentForSync(clkPkg.CopyrightNotice);
            syncVideoRecord.Production.Distributor = this.GetContentForSync(clkPkg.Distributor);
            syncVideoRecord.Production.Grade = this.GetContentForSync(clkPkg.GradeLevel);
            syncVideoRecord.Production.Location = clkPkg.LocationReference.ToString();
            syncVideoRecord.Production.Publisher = this.GetContentForSync(clkPkg.Publisher);
            syncVideoRecord.Production.Source = this.GetContentForSync(clkPkg.Source);

            syncVideoRecord.Protection = new ElvaRia.Upload.Components.au.com.elvaria.home.ProtectionInfo();
            syncVideoRecord.Protection.License = string.Empty;
            // The licence and protection keys are read through the CvdbRecord view of the package.
            syncVideoRecord.Protection.LicenseKey = ((ElvaRiaPackageUtil.CvdbRecord)clkPkg).LicenseKey;
            syncVideoRecord.Protection.ProtectionKey = ((ElvaRiaPackageUtil.CvdbRecord)clkPkg).ProtectedKey;

            syncVideoRecord.Rating = new ElvaRia.Upload.Components.au.com.elvaria.home.RatingInfo();
            syncVideoRecord.Rating.Audience = this.GetContentForSync(clkPkg.GradeLevel);
            syncVideoRecord.Rating.Rating = clkPkg.AudienceRatingID.ToString();

            foreach (ElvaRiaPackageUtil.ClkPackage.Resource clkResource in clkPkg.Resources) {
              ElvaRia.Upload.Components.au.com.elvaria.home.Resource syncResource = new ElvaRia.Upload.Components.au.com.elvaria.home.Resource {
                Checksum = clkResource.Checksum,
                Filename = clkResource.Extension,
                Filesize = (int)clkResource.Size,
                Id = string.Empty,
                Order = clkResource.Number,
                Title = this.GetContentForSync(clkResource.Title)
              };
              syncResourceList.Add(syncResource);
            }
            syncVideoRecord.Resources = syncResourceList.ToArray();

            syncVideoRecord.Summary = new ElvaRia.Upload.Components.au.com.elvaria.home.VideoInfo();
            syncVideoRecord.Summary.Description = this.GetContentForSync(clkPkg.Description);
            syncVideoRecord.Summary.Duration = this.GetContentForSync(clkPkg.Duration);
            syncVideoRecord.Summary.Procucer = this.GetContentForSync(clkPkg.Producer);
            syncVideoRecord.Summary.Title = this.GetContentForSync(clkPkg.Title);
            syncVideoRecord.Summary.Year = this.GetContentForSync(clkPkg.Year);
            if (clkPkg.Series != null && !string.IsNullOrEmpty(clkPkg.Series.Name)) {
              syncVideoRecord.Summary.Series = this.GetContentForSync(clkPkg.Series.Name);
            } else {
              syncVideoRecord.Summary.Series = string.Empty;
            }

            videoList.Add(syncVideoRecord);
          } catch (System.Threading.ThreadAbortException) {
            throw;
          } catch (Exception exception) {
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exception, null, "{C812794F-6EE8-4ee8-9E45-9FDDEE6BEDB1}");
          }
        }

        // The collection is marked dirty, and VideoElements may be empty if every package was
        // skipped or failed.
        syncVideoCollection.IsDirty = true;
        syncVideoCollection.VideoElements = videoList.ToArray();
        return syncVideoCollection;
      }

      private string GetContentForSync(string content) {
        // Control characters are always removed first; the non-ASCII step runs only when
        // sanitizeContent is set.
        content = CvSanitizer.RemoveAsciiControlCharacters(content);
        return this.sanitizeContent ? CvSanitizer.RemoveNonAsciiEscape(content) : content;
      }

      private string GetRecordXmlFilePath(int id) {
        // For id 42 the path is SyncRecordXmlDirPath + "Record_42.xml", which relies on the
        // directory path ending in a separator.
        return string.Format("{0}{1}{2}.xml", SyncRecordXmlDirPath, SYNC_RECORD_PREFIX, id);
      }

      /// <summary>
      /// Writes one named child, Data_&lt;location&gt;, of the record's entry in its per-record
      /// file, holding each dictionary pair as an attribute plus a fresh SyncTime attribute. It
      /// holds the per-record mutex and writes nothing when that mutex is neither acquired nor
      /// overridden by IgnoreTimeout.
      /// </summary>
      private void SaveRecordToIndividualXml(int id, string name, System.Collections.Generic.Dictionary<string, string> data) {
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken(id)) {
          bool mutexRequired = false;
          try {
            mutexRequired = accessToken.WaitOne();
            if (mutexRequired || accessToken.IgnoreTimeout) {
              string prefix = null;
              System.Xml.XmlDocument doc = null;
              System.Xml.XmlNamespaceManager nsMgr = null;
              string srcXmlFilePath = GetRecordXmlFilePath(id);

              // Removes duplicate entries for the ID first, so the update below touches the single
              // surviving entry.
              this.DeleteDuplicateRecords(id, srcXmlFilePath, accessToken);

              LoadXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);

              System.Xml.XmlElement docElement = doc.DocumentElement;
              string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
              System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;

              if (element != null) {
                System.Xml.XmlElement dataElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, name), nsMgr) as System.Xml.XmlElement;
                if (dataElement == null) {
                  dataElement = CreateXmlElement(doc, element, name);
                }
                // Only the keys in data are created or overwritten; other attributes already on
                // the element, such as NotEligible, are kept.
                foreach (System.Collections.Generic.KeyValuePair<string,string> kvp in data) {
                  string key = kvp.Key;
                  string value = kvp.Value;
                  System.Xml.XmlAttribute attr = dataElement.GetAttributeNode(key);
                  if (attr == null) {
                    attr = doc.CreateAttribute(key);
                    dataElement.Attributes.Append(attr);
                  }
                  attr.Value = value;
                }
                System.Xml.XmlAttribute syncTimeAttr = dataElement.GetAttributeNode(RECORD_SYNC_TIME_ELEMENT);
                if (syncTimeAttr == null) {
                  syncTimeAttr = doc.CreateAttribute(RECORD_SYNC_TIME_ELEMENT);
                  dataElement.Attributes.Append(syncTimeAttr);
                }
                // The SyncTime attribute is refreshed on every write, even when the values are
                // unchanged.
                syncTimeAttr.Value = DateTime.Now.Ticks.ToString();
              } else {
                element = doc.CreateElement(RECORD_INFO_ELEMENT, doc.DocumentElement.NamespaceURI);

                CreateXmlElement(doc, element, RECORD_ID_ELEMENT).InnerText = id.ToString();

                // The new entry holds only its ID child at this point, so this lookup finds
                // nothing and the data element is always created.
                System.Xml.XmlElement dataElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, name), nsMgr) as System.Xml.XmlElement;
                if (dataElement == null) {
                  dataElement = CreateXmlElement(doc, element, name);
                }

                foreach (System.Collections.Generic.KeyValuePair<string, string> kvp in data) {
                  string key = kvp.Key;
                  string value = kvp.Value;
                  System.Xml.XmlAttribute attr = doc.CreateAttribute(key);
                  dataElement.Attributes.Append(attr);
                  attr.Value = value;
                }
                System.Xml.XmlAttribute syncTimeAttr = doc.CreateAttribute(RECORD_SYNC_TIME_ELEMENT);
                dataElement.Attributes.Append(syncTimeAttr);
                syncTimeAttr.Value = DateTime.Now.Ticks.ToString();

                // Inserted before the first entry with a larger ID, using the same ordering as the
                // collective writer.
                xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}>{4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
                System.Xml.XmlElement nearestElement = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;
                if (nearestElement == null) {
                  docElement.AppendChild(element);
                } else {
                  docElement.InsertBefore(element, nearestElement);
                }
              }

              // Saved while the per-record mutex is still held.
              SaveXmlDocument(srcXmlFilePath, accessToken, doc);
            }
          } catch (Exception exception) {
            throw exception;
          }
          finally {
            if (mutexRequired) {
              accessToken.ReleaseMutex();
            }
          }
        }
      }

      /// <summary>
      /// Writes MetaValue and SyncTime as child elements of the record's entry in its per-record
      /// file, under the per-record mutex. The same entry can also hold the Data_&lt;location&gt;
      /// children written by the other overload.
      /// </summary>
      private void SaveRecordToIndividualXml(int id, string metaValue) {
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken(id)) {
          bool mutexRequired = false;
          try {
            mutexRequired = accessToken.WaitOne();
            if (mutexRequired || accessToken.IgnoreTimeout) {
              string prefix = null;
              System.Xml.XmlDocument doc = null;
              System.Xml.XmlNamespaceManager nsMgr = null;
              string srcXmlFilePath = GetRecordXmlFilePath(id);

              // Duplicate entries for the ID are removed first, as in the collective writer.
              this.DeleteDuplicateRecords(id, srcXmlFilePath, accessToken);

              LoadXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);

              System.Xml.XmlElement docElement = doc.DocumentElement;
              string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
              System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;

              // An existing entry keeps its other children, including any Data_<location>
              // elements; only MetaValue and SyncTime are replaced.
              if (element != null) {
                System.Xml.XmlElement metaValueElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_META_VALUE_ELEMENT), nsMgr) as System.Xml.XmlElement;
                if (metaValueElement == null) {
                  metaValueElement = CreateXmlElement(doc, element, RECORD_META_VALUE_ELEMENT);
                }
                metaValueElement.InnerText = metaValue;
                System.Xml.XmlElement syncTimeElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, RECORD_SYNC_TIME_ELEMENT), nsMgr) as System.Xml.XmlElement;
                if (syncTimeElement == null) {
                  syncTimeElement = CreateXmlElement(doc, element, RECORD_SYNC_TIME_ELEMENT);
                }
                syncTimeElement.InnerText = DateTime.Now.Ticks.ToString();
              } else {
                element = doc.CreateElement(RECORD_INFO_ELEMENT, doc.DocumentElement.NamespaceURI);

                CreateXmlElement(doc, element, RECORD_ID_ELEMENT).InnerText = id.ToString();
                CreateXmlElement(doc, element, RECORD_META_VALUE_ELEMENT).InnerText = metaValue;
                CreateXmlElement(doc, element, RECORD_SYNC_TIME_ELEMENT).InnerText = DateTime.Now.Ticks.ToString();

                // A new entry is placed before the first entry with a larger ID, so the file stays
                // in ascending order.
                xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}>{4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
                System.Xml.XmlElement nearestElement = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;
                if (nearestElement == null) {
                  docElement.AppendChild(element);
                } else {
                  docElement.InsertBefore(element, nearestElement);
                }
              }

              SaveXmlDocument(srcXmlFilePath, accessToken, doc);
            }
          } catch (Exception exception) {
            throw exception;
          }
          finally {
            if (mutexRequired) {
              accessToken.ReleaseMutex();
            }
          }
        }
      }

      /// <summary>
      /// Returns the attributes of the named child element as a dictionary. The dictionary is empty
      /// when the entry or element is absent, or when the mutex was neither acquired nor
      /// overridden.
      /// </summary>
      private System.Collections.Generic.Dictionary<string,string> GetRecordAttributesFromIndividualXml(int id, string name) {
        System.Collections.Generic.Dictionary<string, string> dic = new System.Collections.Generic.Dictionary<string,string>();
        using (ElvaRia.Upload.Components.Data.MutexAccessToken accessToken = GetAccessToken(id)) {
          bool mutexRequired = false;
          try {
            mutexRequired = accessToken.WaitOne();
            if (mutexRequired || accessToken.IgnoreTimeout) {
              string prefix = null;
              System.Xml.XmlDocument doc = null;
              System.Xml.XmlNamespaceManager nsMgr = null;
              string srcXmlFilePath = GetRecordXmlFilePath(id);
              
              LoadXmlDocument(srcXmlFilePath, accessToken, out doc, out nsMgr, out prefix);

              string xpathExpr = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT, RECORD_ID_ELEMENT, id);
              System.Xml.XmlElement element = doc.SelectSingleNode(xpathExpr, nsMgr) as System.Xml.XmlElement;
              if (element != null) {
                System.Xml.XmlElement nameElement = element.SelectSingleNode(string.Format("{0}:{1}", prefix, name), nsMgr) as System.Xml.XmlElement;
                if (nameElement != null) {
                  foreach(System.Xml.XmlAttribute attr in nameElement.Attributes) {
                    string key = attr.Name;
                    string value = attr.Value;
                    // Only the first occurrence of an attribute name is kept.
                    if (!dic.ContainsKey(key)) {
                      dic.Add(key, value);
                    }
                  }
                }
              }
            }
          } catch (Exception exception) {
            throw exception;
          }
          finally {
            if (mutexRequired) {
              accessToken.ReleaseMutex();
            }
          }
        }
        return dic;
      }

      private void RemoveRecordFromIndividualXml(int id) {
        // Deletes the whole per-record file, and with it every Data_<location> element stored for
        // the record. No mutex is taken for the deletion.
        CvFileController.DeleteFileIfExists(GetRecordXmlFilePath(id));
      }
    }
}
