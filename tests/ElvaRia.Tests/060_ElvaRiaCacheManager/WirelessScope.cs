using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ElvaRia.Tests.CacheManager
{
    /// <summary>
    /// A library server for the Wireless manager: temp service (app) and data folders named in HKLM ElvaRia Library
    /// (an empty CVDB.mdb makes it local), the service stand-in exe in the app folder, and no other ElvaRia Home or Library values.
    /// Keys are spelled as the code spells them (Mono's registry keeps each spelling apart).
    /// </summary>
    internal sealed class WirelessScope : IDisposable
    {
        public const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        public const string HomeKey = @"SOFTWARE\ElvaRia\ElvaRia Home";
        public const string Service = "ElvaRia Online Upload Service";
        private static readonly string Sep = Path.DirectorySeparatorChar.ToString();

        public readonly string Root = Path.Combine(Path.GetTempPath(), "t060_" + Guid.NewGuid().ToString("N")) + Sep;
        public string App { get { return Root + "app" + Sep; } }
        public string Data { get { return Root + "data" + Sep; } }

        public WirelessScope()
        {
            Clear();
            Directory.CreateDirectory(App);
            Directory.CreateDirectory(Data);
            File.WriteAllText(Data + "CVDB.mdb", "");
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElvaRiaOnlineUploadService.exe"), App + "ElvaRiaOnlineUploadService.exe");
            Set(LibraryKey, "LibraryServerAppPath", App);
            Set(LibraryKey, "DataPath", Data);
            Set(LibraryKey, "DatabasePath", Data + "CVDB.mdb");
        }

        public static void Set(string key, string name, object value)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(key))
                k.SetValue(name, value);
        }

        public static object Get(string key, string name)
        {
            using (RegistryKey k = Registry.LocalMachine.OpenSubKey(key))
                return k == null ? null : k.GetValue(name);
        }

        public string Write(string relative, string text)
        {
            string path = Path.Combine(Root, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        private static void Clear()
        {
            foreach (string key in new[] { HomeKey, LibraryKey })
                using (RegistryKey k = Registry.LocalMachine.CreateSubKey(key))
                    foreach (string name in k.GetValueNames())
                        k.DeleteValue(name);
            ServiceControl.ServiceController.Delete(Service);
        }

        public void Dispose()
        {
            Clear();
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    /// <summary>
    /// Answers every message box that opens on the UI thread while it lives (Mono's MessageBoxForm) and keeps its text.
    /// </summary>
    internal sealed class MessageBoxAnswerer : IDisposable
    {
        public readonly List<string> Texts = new List<string>();
        public DialogResult Answer = DialogResult.OK;
        private readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };

        public MessageBoxAnswerer()
        {
            timer.Tick += delegate
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible).ToList())
                {
                    Texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                    box.DialogResult = Answer;
                }
            };
            timer.Start();
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }

    internal static class FormDriver
    {
        public static T Member<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        public static object Call(object owner, string name, params object[] args)
        {
            return owner.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Invoke(owner, args);
        }

        /// <summary>Pumps the UI thread until done() holds (at most 20 s).</summary>
        public static bool PumpUntil(Func<bool> done)
        {
            DateTime until = DateTime.Now.AddSeconds(20);
            while (!done() && DateTime.Now < until)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            return done();
        }
    }
}
