using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Controller.Database;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateUiLogic
{
    /// <summary>The files the COSA host's searcher would hand out, and their data; BeforeEach runs as each is handed out.</summary>
    public class HostFiles : IFileSearcher
    {
        public List<RepositoryFileInfo> Files { get; } = new List<RepositoryFileInfo>();
        public Dictionary<Guid, byte[]> Data { get; } = new Dictionary<Guid, byte[]>();
        public Action<RepositoryFileInfo> BeforeEach { get; set; }

        public IEnumerable<RepositoryFileInfo> GetFiles(FileSearchPara para)
        {
            foreach (var file in Files)
            {
                BeforeEach?.Invoke(file);
                yield return file;
            }
        }

        public Stream GetDataStream(Guid checksum) { return Data.ContainsKey(checksum) ? new MemoryStream(Data[checksum]) : null; }
    }

    /// <summary>The host's cache of converted files, by checksum and location.</summary>
    public class HostCache : ICacheDataManager
    {
        public Dictionary<string, byte[]> Files { get; } = new Dictionary<string, byte[]>();

        public static string Key(Guid checksum, DataLocations location) { return checksum + "_" + location; }
        public Stream GetCacheData(Guid checksum, DataLocations location) { return Files.ContainsKey(Key(checksum, location)) ? new MemoryStream(Files[Key(checksum, location)]) : null; }
        public void SaveCacheData(Stream source, long size, Guid checksum, DataLocations location)
        {
            var data = new MemoryStream();
            source.CopyTo(data);
            Assert.Equal(size, data.Length);
            Files[Key(checksum, location)] = data.ToArray();
        }
        public void CleanCacheData(Guid checksum) { }
        public bool IsCacheExisted(Guid checksum, DataLocations location) { return Files.ContainsKey(Key(checksum, location)); }
    }

    /// <summary>Keeps what it is asked to upload.</summary>
    public class Uploads : IFileUploader
    {
        public Dictionary<int, byte[]> Files { get; } = new Dictionary<int, byte[]>();

        public void UploadFile(FileUploadPara para)
        {
            using (var stream = para.FileInfo.StreamCreator())
            using (var data = new MemoryStream())
            {
                stream.CopyTo(data);
                Files[para.FileInfo.Id] = data.ToArray();
            }
            para.ProgressInfo.UploadState = FileUploadStates.Uploaded;
        }
    }
}
