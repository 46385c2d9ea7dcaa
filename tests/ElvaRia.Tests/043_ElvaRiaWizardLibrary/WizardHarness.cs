using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using ElvaRia.Wizard;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.WizardLibrary
{
    /// <summary>
    /// 035's shell around one wizard of 043's pages: the wizard service, the logger and a page host in a
    /// shown window (the size of MainForm's page host), as Program.Main joins them. The message service
    /// answers OK to the cancel warning without showing a box and counts the warnings hidden.
    /// </summary>
    internal sealed class WizardHarness : IDisposable, IMessageService
    {
        public static readonly XNamespace Ns = Consts.WizardNamespace;

        public readonly ServiceContainer Services = new ServiceContainer();
        public readonly WizardService Wizards;
        readonly Form _window = new Form { ClientSize = new System.Drawing.Size(560, 400) };

        public WizardHarness()
        {
            Wizards = new WizardService { Site = Services };
            Services.AddService(typeof(IWizardService), Wizards);
            Services.AddService(typeof(IMessageService), this);
            Services.AddService(typeof(ILogger), new TraceLogger());
            var host = new WizardPageHost { Dock = DockStyle.Fill };
            ((IObjectWithSite)host).Site = Services;
            host.Initialize();
            _window.Controls.Add(host);
            _window.Show();
        }

        /// <summary>Makes a page as WizardService.CreateWizards does: Site, name, then its settings.</summary>
        public T Page<T>(string name, XElement settings = null) where T : IWizardPage, new()
        {
            var page = new T();
            ((IObjectWithSite)page).Site = Services;
            page.Name = name;
            if (settings != null)
                page.LoadSettings(settings);
            return page;
        }

        /// <summary>Starts a wizard on the given data (no dataType: the shell keeps the data it has).</summary>
        public void Run(IWizardData data, params IWizardPage[] pages)
        {
            var wizard = new global::ElvaRia.Wizard.Wizard { Name = "test", Data = data };
            foreach (var page in pages)
                wizard.Pages.Add(page);
            Wizards.Wizards.Add(wizard);
            Wizards.ActiveWizard = wizard;
        }

        public static XElement Settings(params object[] content)
        {
            return new XElement(Ns + "settings", content);
        }

        public static XElement Action<T>()
        {
            return new XElement(Ns + "action", new XAttribute("type", typeof(T).AssemblyQualifiedName));
        }

        public static T Find<T>(Control page, string name) where T : Control
        {
            return (T)page.Controls.Find(name, true).Single();
        }

        /// <summary>Runs the window's messages until the condition holds (at most a minute).</summary>
        public static void PumpUntil(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddMinutes(1);
            while (!done() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.True(done());
        }

        public int CancelWarningsHidden;

        public void HideCancelWarnning() { CancelWarningsHidden++; }

        public DialogResult ShowCancelWarnning(string message = null) { return DialogResult.OK; }

        public void Dispose()
        {
            _window.Dispose();
        }
    }

    /// <summary>
    /// Keeps the values of HKLM keys and puts them back at the end (Mono's emulated registry; every
    /// access opens its own short-lived handle).
    /// </summary>
    internal sealed class SavedRegistry : IDisposable
    {
        readonly Dictionary<string, Dictionary<string, object>> _saved = new Dictionary<string, Dictionary<string, object>>();

        public SavedRegistry(params string[] keyPaths)
        {
            foreach (string path in keyPaths)
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
                    _saved[path] = key.GetValueNames().ToDictionary(n => n, n => key.GetValue(n));
        }

        public static void Set(string path, string name, object value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
                key.SetValue(name, value);
        }

        public static object Get(string path, string name)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
                return key.GetValue(name);
        }

        public void Dispose()
        {
            foreach (var saved in _saved)
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(saved.Key))
                {
                    foreach (string name in key.GetValueNames().Where(n => !saved.Value.ContainsKey(n)))
                        key.DeleteValue(name, false);
                    foreach (var value in saved.Value)
                        key.SetValue(value.Key, value.Value);
                }
        }
    }
}
