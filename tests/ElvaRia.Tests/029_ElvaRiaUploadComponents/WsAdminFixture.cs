using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using ElvaRia.Stubs.WsAdmin;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// The wsAdmin stand-in on the port of 029's default service URL (http://127.0.0.1:28029/wsAdmin.asmx),
    /// so every CvHomeAdmin the product creates reaches it. Tests that use it share this collection.
    /// </summary>
    [CollectionDefinition(Name, DisableParallelization = true)]
    public class WsAdminCollection : ICollectionFixture<WsAdminFixture>
    {
        public const string Name = "029 wsAdmin";
    }

    public class WsAdminFixture : IDisposable
    {
        public const string User = "storage-user";
        public const string Password = "storage-pw";

        public WsAdminStandIn StandIn { get; }

        public WsAdminFixture()
        {
            var data = new WsAdminData { FilesDirectory = Path.Combine(Path.GetTempPath(), "wsadmin_" + Guid.NewGuid().ToString("N")) };
            Directory.CreateDirectory(data.FilesDirectory);
            data.Users[User] = Password;
            StandIn = new WsAdminStandIn(data, 28029);
        }

        public void Dispose()
        {
            StandIn.Dispose();
            try { Directory.Delete(StandIn.Data.FilesDirectory, true); } catch (IOException) { }
        }
    }

    /// <summary>
    /// A temporary folder (with a trailing separator, as the product's binary paths have), removed at the end.
    /// </summary>
    public sealed class TempDir : IDisposable
    {
        public string Path { get; } = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t029_" + Guid.NewGuid().ToString("N")) + System.IO.Path.DirectorySeparatorChar;

        public TempDir() { Directory.CreateDirectory(Path); }

        public string File(string name) { return System.IO.Path.Combine(Path, name); }

        public void Dispose() { try { Directory.Delete(Path, true); } catch (IOException) { } }
    }

    /// <summary>
    /// Keeps values of an HKLM key and puts them back at the end. Every access opens its own short-lived
    /// handle: Mono's registry drops a key that one handle empties while another handle is open.
    /// </summary>
    public sealed class RegistryValues : IDisposable
    {
        private readonly string keyPath;
        private readonly Dictionary<string, object> saved = new Dictionary<string, object>();

        public RegistryValues(string keyPath, params string[] names)
        {
            this.keyPath = keyPath;
            using (var key = Registry.LocalMachine.CreateSubKey(keyPath))
                foreach (var name in names)
                    saved[name] = key.GetValue(name);
        }

        public void Set(string name, object value)
        {
            using (var key = Registry.LocalMachine.CreateSubKey(keyPath))
                key.SetValue(name, value);
        }

        public void Dispose()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(keyPath))
                foreach (var value in saved)
                {
                    if (value.Value == null) key.DeleteValue(value.Key, false); else key.SetValue(value.Key, value.Value);
                }
        }
    }
}
