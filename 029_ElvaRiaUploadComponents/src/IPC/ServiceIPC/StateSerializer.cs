using System;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    /// <summary>
    /// The serializer is responsible for serializing the state.
    /// It stores the state as [state id].xml in the storage dir.
    /// </summary>
    public class ProcessErrorStateSerializer : StateSerializer<ProcessError>
    {
        /// <summary>
        /// Get the state id from the state file path.
        /// </summary>
        public static int GetStateID(string stateFilePath)
        {
            int stateId = 0;
            // A file name that is not a number gives 0, so callers can't tell it apart from a
            // state whose ID is 0.
            int.TryParse(Path.GetFileNameWithoutExtension(stateFilePath), out stateId);
            return stateId;
        }

        /// <summary>
        /// Shared interface to get the state file path.
        /// </summary>
        public static string GetStateFilePath(int stateId)
        {
            // StorageDirPath always ends in a backslash, so no separator is added. Example: ID 42
            // gives "...\ProcessError\42.xml".
            return string.Format("{0}{1}.xml", StorageDirPath, stateId);
        }


        /// <summary>
        /// The overrided method to get the state file path based on the state type.
        /// </summary>
        protected override String GetSerializedFilePath(ProcessError state)
        {
            return GetStateFilePath(state.ID);
        }
    }

    /// <summary>
    /// The serializer is responsible for serializing the state.
    /// It stores the state as [state id].xml in the storage dir.
    /// </summary>
    public class RecordStateSerializer : StateSerializer<RecordState>
    {
        /// <summary>
        /// Uses the same "[id].xml" naming as the ProcessError serializer, but in the RecordState
        /// directory.
        /// </summary>
        public string GetSerializedFilePath(int stateId)
        {
            return string.Format("{0}{1}.xml", StorageDirPath, stateId);
        }

        /// <summary>
        /// The overrided method to get the state file path based on the state type.
        /// </summary>
        protected override String GetSerializedFilePath(RecordState state)
        {
            return GetSerializedFilePath(state.ID);
        }
    }

    /// <summary>
    /// The serializer is responsible for serializing the state.
    /// It stores the state in a storage dir named after the state type.
    /// </summary>
    public abstract class StateSerializer<T> where T : ServiceState
    {
        protected XmlSerializer serializer;

        /// <summary>
        /// Runs once for each T, before the first serializer of that type is created.
        /// </summary>
        static StateSerializer()
        {
            InitializeTempDirPath();
        }

        protected static void InitializeTempDirPath()
        {
            using (CvNetEx net = new CvNetEx())
            {
                string dir = net.GetLibraryServerDataPath();

                // When no library server path is given, the storage falls back to the user's temp
                // folder.
                if (string.IsNullOrEmpty(dir))
                    dir = string.Format(@"{0}ElvaRia\", Path.GetTempPath());

                StorageDirPath = string.Format(@"{0}Temp\ServiceIPC\{1}\", dir, typeof(T).Name);

                // If the directory can't be created, this is ignored and the failure only shows up
                // later when a state is saved.
                try
                {
                    if (!Directory.Exists(StorageDirPath))
                    {
                        Directory.CreateDirectory(StorageDirPath);
                    }
                }
                catch
                {

                }
            }
        }

        public StateSerializer()
        {
            serializer = new XmlSerializer(typeof(T));
        }

        public static string StorageDirPath { set; get; }

        /// <summary>
        /// Base class method for the serialization of the state .
        /// It will call the derived classes overrided methods to get the 
        /// file path according to the state it's serializing.
        /// </summary>
        public virtual string SerializeState(T state)
        {
            string filePath = GetSerializedFilePath(state);

            // FileMode.Create overwrites any earlier state file with the same ID.
            using (FileStream fs = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite))
            {
                serializer.Serialize(fs, state);
            }

            return filePath;
        }


        public virtual T DeserializeState(String serializedFilePath)
        {
            T state = default(T);
            
            using (FileStream fs = new FileStream(serializedFilePath, FileMode.Open, FileAccess.Read))
            {
                // DTDs and external entities are turned off, so state files can't pull in outside
                // content while being read.
                var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                using (XmlReader reader = XmlReader.Create(fs, settings))
                {
                    state = (T)serializer.Deserialize(reader);
                }
            }

            return state;
        }

        /// <summary>
        /// The overrided method to get the state file path based on the state type.
        /// </summary>
        protected abstract String GetSerializedFilePath(T state);
    }
}
