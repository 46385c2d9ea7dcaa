using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Net;
using System.ServiceModel.Configuration;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using ElvaRia.License;
using ElvaRia.Stubs.LicenseServices;
using ElvaRia.Wizard;
using ElvaRia.Wizard.Library;
using ElvaRia.Wizard.Library.Lincesing;
using ElvaRia.Wizard.Library.Proxy;
using HttpProxy;
using Xunit;

namespace ElvaRia.Tests.WizardLibrary
{
    /// <summary>Holds the apply page's actions until the test cancels them.</summary>
    public class WaitingAction : IAction
    {
        public static readonly ManualResetEvent Started = new ManualResetEvent(false);

        public void Execute(IWizardData data)
        {
            Started.Set();
            Thread.Sleep(TimeSpan.FromSeconds(30));
        }

        public void Rollback(IWizardData data)
        {
        }
    }

    /// <summary>
    /// 043's activation and proxy wizards in 035's shell under Xvfb. The licence stand-ins (stubs/LicenseServices)
    /// refuse: no activation data arrives, so the licence actions run on their refusal paths only. The collection's
    /// name puts it among those that run before any System.Web call (SystemWebLastOrderer): it reads WCF endpoints.
    /// </summary>
    [Collection("Licence and proxy wizards")]
    public class WizardLibraryTests : IDisposable
    {
        const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        const string ExchangeKey = @"Software\ElvaRia\ElvaRia Exchange";
        readonly WizardHarness _shell = new WizardHarness();
        readonly SavedRegistry _registry = new SavedRegistry(LibraryKey, ExchangeKey);

        public void Dispose()
        {
            _shell.Dispose();
            _registry.Dispose();
        }

        [Fact]
        public void ManualActivation_SkipsTheDownloadAndGoesOnFromTheFailedPage()
        {
            var model = new ActivateModel();
            var type = _shell.Page<ActivateTypePage>("type");
            var failed = _shell.Page<DownloadFailedPage>("downloadFailed");
            var libraries = _shell.Page<LicensedContentLibrariesPage>("libraries", WizardHarness.Settings());
            _shell.Run(model, type, _shell.Page<DownloadActivateDataPage>("download"), failed, libraries);

            WizardHarness.Find<RadioButton>(type, "radioButton2").Checked = true;
            WizardHarness.Find<Button>(type, "NextButton").PerformClick();

            Assert.Same(failed, _shell.Wizards.ActivePage);
            Assert.Equal(new[] { false, false }, new[] { model.AutoActivate, model.TryDownload });
            Assert.True(ButtonsApart(failed));
            WizardHarness.Find<CheckBox>(failed, "EnableManualActivateCheckBox").Checked = true;
            WizardHarness.Find<Button>(failed, "NextButton").PerformClick();
            Assert.Same(libraries, _shell.Wizards.ActivePage);
            Assert.True(model.ManualActivate);
            Assert.True(ButtonsApart(libraries));
        }

        /// <summary>The page's Back and Next buttons, as shown in the shell, are both visible and apart.</summary>
        static bool ButtonsApart(Control page)
        {
            Application.DoEvents();
            Button back = WizardHarness.Find<Button>(page, "BackButton"), next = WizardHarness.Find<Button>(page, "NextButton");
            return back.Visible && next.Visible && !back.Bounds.IntersectsWith(next.Bounds);
        }

        [Fact]
        public void AutomaticActivation_EndsInTheRefusalsOfTheLicenceServiceAndTheLicenceMirrors()
        {
            string product = ((ClientSection)ConfigurationManager.GetSection("system.serviceModel/client"))
                .Endpoints.Cast<ChannelEndpointElement>().First(e => e.Name == "IProductLicenseService").Address.ToString();
            const string mirrorUrl = "http://127.0.0.1:28043/licences/";
            // The program's config names the mirrors; the test host (no entry assembly) reads no applicationSettings under Mono.
            var settings = (ApplicationSettingsBase)typeof(StandardActionPage).Assembly.GetType("ElvaRia.Wizard.Library.Properties.Settings").GetProperty("Default").GetValue(null);
            settings["LicenseHttpServers"] = new StringCollection { mirrorUrl };
            new ZalroNex.ZalroNexObjectEx().SetLibraryProxyEnableStatus(false); // no library proxy on this machine
            var model = new ActivateModel { ActivateKey = "0000ABCD" };
            var type = _shell.Page<ActivateTypePage>("type");
            var download = _shell.Page<DownloadActivateDataPage>("download", WizardHarness.Settings(
                WizardHarness.Action<DownloadFormLicenseServiceAction>(), WizardHarness.Action<DownLoadFromHttpServerAction>(),
                WizardHarness.Action<CleanupDownloadViolationAction>()));
            var failed = _shell.Page<DownloadFailedPage>("downloadFailed");
            using (var services = new LicenseServicesHost(product.Substring(0, product.Length - "ProductLicenseService".Length), null))
            using (var mirror = new LicenceFileMirror(mirrorUrl))
            try
            {
                _shell.Run(model, type, download, failed);
                WizardHarness.Find<Button>(type, "NextButton").PerformClick();
                WizardHarness.PumpUntil(() => _shell.Wizards.ActivePage == failed);

                Assert.Null(model.ActivateData);
                Assert.False(model.TryDownload);
                Assert.Equal(new[] { "Failed to download licences from ElvaRia Licence Service.", "Failed to download licences from " + mirrorUrl + "." },
                    WizardHarness.Find<Label>(failed, "ErrorMessageLabel").Text.Split(new[] { Environment.NewLine }, StringSplitOptions.None));
                // The stand-in records a request after it has answered it.
                System.Threading.SpinWait.SpinUntil(() => services.StandIn.Requests.Count() >= 3, 10000);
                Assert.Equal(Enumerable.Repeat("GetCustomInfo 0000ABCD", 3), services.StandIn.Requests);
                Assert.Equal(Enumerable.Repeat("/licences/0000ABCD.cvlic", 3), mirror.Requests);
            }
            finally
            {
                settings["LicenseHttpServers"] = new StringCollection();
            }
        }

        [Fact]
        public void ApplyLicences_RemovesAnUnlicensedLibraryAndReportsACancel()
        {
            SavedRegistry.Set(LibraryKey, "School Name", "Old School");
            SavedRegistry.Set(LibraryKey, "License Key", "OLD-KEY");
            var model = new ActivateModel { ActivateData = new ActivateData { ProductLicenses = new[] { new ProductLicense { Product = "Library" } } } };
            var apply = _shell.Page<ApplyLicensesPage>("apply", WizardHarness.Settings(
                WizardHarness.Action<RegisterLibraryLicenseAction>(), WizardHarness.Action<WaitingAction>()));
            var failed = _shell.Page<ActivateFailedPage>("activateFailed");
            WaitingAction.Started.Reset();

            _shell.Run(model, apply, failed);
            WizardHarness.PumpUntil(() => WaitingAction.Started.WaitOne(0));
            Assert.Null(SavedRegistry.Get(LibraryKey, "School Name"));
            Assert.Null(SavedRegistry.Get(LibraryKey, "License Key"));
            WizardHarness.Find<Button>(apply, "CancelButton").PerformClick();
            WizardHarness.PumpUntil(() => _shell.Wizards.ActivePage == failed);

            Assert.Equal(new[] { "User cancelled operation." }, model.Violation.Message);
            Assert.Equal("User cancelled operation.", WizardHarness.Find<Label>(failed, "ErrorMessageLabel").Text);
            Assert.False(model.IsDirty);
        }

        [Fact]
        public void ExchangeRegistration_KeepsTheValuesItFindsAndItsRollbackLeavesThem()
        {
            SavedRegistry.Set(ExchangeKey, "UserName", "existing-user");
            var action = new RegisterExchangeLicenceAction { Site = _shell.Services };
            var model = new ActivateModel { ActivateData = new ActivateData { ProductLicenses = new[] { new ProductLicense { Product = "Exchange", IsLicensed = true, License = "not decrypted" } } } };

            action.Execute(model);
            action.Rollback(model);

            Assert.Equal("existing-user", SavedRegistry.Get(ExchangeKey, "UserName"));
            Assert.Null(SavedRegistry.Get(ExchangeKey, "RegistryCheck"));
        }

        [Fact]
        public void LicensedContentLibraries_ShowNoProductsWithoutActivationData()
        {
            var page = _shell.Page<LicensedContentLibrariesPage>("libraries", WizardHarness.Settings());

            _shell.Run(new LicensedModel(), page);

            Assert.Same(page, _shell.Wizards.ActivePage);
            Assert.Empty(WizardHarness.Find<ImageListBox>(page, "imageListBox").Items);
            Assert.True(WizardHarness.Find<Label>(page, "NoProductsLabel").Visible);
        }

        [Fact]
        public void ProxySettings_AreSavedByThePageAndReadBack()
        {
            var page = _shell.Page<ProxySettingsPage>("proxy");
            new ZalroNex.ZalroNexObjectEx().SetProxyBypassOnLocalStatus(true);
            _shell.Run(new ProxySettingsModel { ShowProxySettings = true }, page);
            WizardHarness.Find<CheckBox>(page, "chkRequireProxy").Checked = true;
            WizardHarness.Find<CheckBox>(page, "chkBypassLocal").Checked = false;
            WizardHarness.Find<RadioButton>(page, "rdoManualProxyConfigure").Checked = true;
            WizardHarness.Find<TextBox>(page, "txtManualProxyAddress").Text = "proxy.school.example";
            WizardHarness.Find<TextBox>(page, "txtManualProxyPort").Text = "8080";
            WizardHarness.Find<CheckBox>(page, "chkRequireAuthenticate").Checked = true;
            WizardHarness.Find<TextBox>(page, "txtAuthenticateUserName").Text = @"SCHOOL\teacher";
            WizardHarness.Find<TextBox>(page, "txtAuthenticatePassword").Text = "pw-1";
            WizardHarness.Find<TextBox>(page, "confirmPasswordTextBox").Text = "pw-1";

            WizardHarness.Find<Button>(page, "NextButton").PerformClick();
            var saved = new ProxySettingsModel();

            Assert.Equal("@previous", page.FollowingPage);
            Assert.Equal(new object[] { true, false, false, "http://proxy.school.example", "8080", true, @"SCHOOL\teacher", "pw-1" },
                new object[] { saved.Enabled, saved.BypassLocal, saved.IsAutoConfig, saved.ManualUrl, saved.ManualPort, saved.RequiredAuthentication, saved.UserName, saved.Password });
            Assert.Equal(new Uri("http://proxy.school.example:8080/"), ((WebProxy)saved.CreateProxy("http://www.elvaria.example/")).Address);
        }

        /// <summary>Runs the proxy test page on web sites that answer with the given statuses; the proxy is off.</summary>
        ProxySettingsModel TestProxy(ProxyTesingPage page, params string[] statuses)
        {
            new ZalroNex.ZalroNexObjectEx().SetLibraryProxyEnableStatus(true);
            var sites = statuses.Select(s => new LocalSite { Status = s }.Start()).ToArray();
            try
            {
                page.LoadSettings(WizardHarness.Settings(sites.Select((s, i) => new XElement(WizardHarness.Ns + "website",
                    new XAttribute("name", "Site " + (i + 1)), new XAttribute("url", "http://" + s.Endpoint + "/")))));
                var model = new ProxySettingsModel { Enabled = false };
                _shell.Run(model, page);
                WizardHarness.PumpUntil(() => _shell.Wizards.Navigatable);
                return model;
            }
            finally
            {
                foreach (var site in sites)
                    site.Dispose();
            }
        }

        static CycleProgressBarImage Bar(Control page, int index)
        {
            return WizardHarness.Find<CycleProgressBar>(page, "cycleProgressBar" + (index + 1)).Image;
        }

        [Fact]
        public void ProxyTest_SavesTheSettingsWhenEverySiteAnswers()
        {
            var page = _shell.Page<ProxyTesingPage>("test");

            ProxySettingsModel model = TestProxy(page, "200 OK");

            Assert.False(model.Violation.HasViolation);
            Assert.Equal(new[] { CycleProgressBarImage.Success, CycleProgressBarImage.Success }, new[] { Bar(page, 0), Bar(page, 1) });
            Assert.False(model.IsDirty);
            Assert.False(new ZalroNex.ZalroNexObjectEx().IsLibraryProxyEnabled());
            Assert.Equal(1, _shell.CancelWarningsHidden);
        }

        [Fact]
        public void ProxyTest_AFailingSiteFailsItsBarAndBlocksTheSave()
        {
            var page = _shell.Page<ProxyTesingPage>("test");

            ProxySettingsModel model = TestProxy(page, "200 OK", "500 Internal Server Error");

            Assert.Equal(new[] { "Failed to connect to Site 2." }, model.Violation.Message);
            Assert.Equal(new[] { CycleProgressBarImage.Success, CycleProgressBarImage.Failure }, new[] { Bar(page, 1), Bar(page, 2) });
            Assert.True(model.IsDirty);
            Assert.True(new ZalroNex.ZalroNexObjectEx().IsLibraryProxyEnabled());
        }
    }
}
