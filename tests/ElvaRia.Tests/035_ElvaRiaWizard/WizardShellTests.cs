using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using ElvaRia.Wizard;
using Xunit;

namespace ElvaRia.Tests.WizardShell
{
    /// <summary>A page of the test wizards (App.config's wizardservice section): enlisted unless its settings say enlist="false".</summary>
    public class TestPage : WizardPageTemplate
    {
        public XElement Settings;
        public IWizardData Data;
        public IServiceProvider PageServices => Services;
        public override void LoadSettings(XElement settings) => Settings = settings;
        public override void LoadData(IWizardData data) => Data = data;
        public override bool IsEnlist => (string)Settings?.Attribute("enlist") != "false";
        public void Close(string followingPage) => OnClosed(followingPage);
    }

    public class TestData : IWizardData
    {
        public bool IsDirty { get; set; }
        public bool Cancelled { get; set; }
        public bool Applied { get; set; }
    }

    /// <summary>
    /// 035's shell as Program.Main builds it, on the test wizards "first" (welcome, hidden, Details; TestData)
    /// and "second" (start, finish; no dataType).
    /// </summary>
    [Collection("ElvaRiaWizard")]
    public class WizardShellTests : IDisposable
    {
        readonly ServiceContainer services = new ServiceContainer();
        readonly WizardService wizards;
        MainForm form;

        public WizardShellTests()
        {
            wizards = new WizardService { Site = services };
            services.AddService(typeof(IWizardService), wizards);
        }

        public void Dispose() => form?.Dispose();

        TestPage Page => (TestPage)wizards.ActivePage;

        /// <summary>The main window and the message service, started as Program.Main starts them.</summary>
        void StartWindow()
        {
            var messages = new MessageService { Site = services };
            form = new MainForm();
            ((IObjectWithSite)form).Site = services;
            services.AddService(typeof(IMessageService), messages);
            services.AddService(typeof(MainForm), form);
            wizards.InitializeService();
            form.InitializeService();
            messages.InitializeService();
            form.Show();
            Application.DoEvents();
        }

        /// <summary>Clicks a button of the wizard's next message box (captioned with the window's title) as soon as it shows.</summary>
        static Timer Answer(string button)
        {
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f.Text == "ElvaRia Wizard");
                var target = box?.Controls.OfType<Button>().FirstOrDefault(b => b.Text == button);
                if (target != null) { timer.Stop(); target.PerformClick(); }
            };
            timer.Start();
            return timer;
        }

        [Fact]
        public void BuildsTheConfiguredWizardsAndStartsOnTheFirst()
        {
            wizards.InitializeService();

            Assert.Equal(new[] { "first", "second" }, wizards.Wizards.Select(w => w.Name));
            Assert.Equal(new[] { "welcome", "hidden", "Details" }, wizards.Wizards[0].Pages.Select(p => p.Name));
            Assert.IsType<FinishPage>(wizards.Wizards[1].Pages[1]);
            // The test host has no /w: argument: the first wizard, its first page, a fresh TestData.
            Assert.Same(wizards.Wizards[0], wizards.ActiveWizard);
            Assert.Equal("welcome", Page.Name);
            Assert.Same(services, Page.PageServices);
            Assert.Equal("Welcome", (string)Page.Settings.Attribute("title"));
            Assert.Single(Page.Settings.Elements(XName.Get("step", Consts.WizardNamespace)));
            Assert.IsType<TestData>(wizards.ActiveWizard.Data);
            Assert.Same(wizards.ActiveWizard.Data, Page.Data);
            Assert.Contains("IMessageService", Assert.Throws<InvalidOperationException>(() => services.GetRequiredService<IMessageService>()).Message);
        }

        [Fact]
        public void WizardArgumentIsReadFromTheCommandLine()
        {
            Assert.Equal("Activate", CommandArgumentsHelper.GetValue(new[] { "x.exe", "/v:1", "/W:Activate" }, "w"));
            Assert.Null(CommandArgumentsHelper.GetValue(new[] { "x.exe" }, "w"));
        }

        [Fact]
        public void StartFailsWithoutConfiguredWizards()
        {
            // The program itself, beside a configuration that lists no wizard.
            string dir = Path.Combine(Path.GetTempPath(), "wiz035_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElvaRia.Library.InitializeWizard.exe");
                File.Copy(exe, Path.Combine(dir, Path.GetFileName(exe)));
                File.WriteAllText(Path.Combine(dir, Path.GetFileName(exe) + ".config"),
                    "<configuration><configSections><section name='wizardservice' type='ElvaRia.Wizard.WizardServiceSettingsHandler, ElvaRia.Library.InitializeWizard' /></configSections>" +
                    "<wizardservice xmlns='urn:schema-elvaria-com-au:wizards'><wizards /></wizardservice></configuration>");
                var start = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, Path.GetFileName(exe)) + "\"") { UseShellExecute = false, RedirectStandardError = true };
                start.EnvironmentVariables["MONO_PATH"] = AppDomain.CurrentDomain.BaseDirectory;   // its libraries
                using (var program = Process.Start(start))
                {
                    string error = program.StandardError.ReadToEnd();
                    Assert.True(program.WaitForExit(30000));
                    Assert.NotEqual(0, program.ExitCode);
                    Assert.Contains("ArgumentOutOfRangeException", error);
                }
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void ClosingPagesNavigatesAcrossPagesAndWizards()
        {
            wizards.InitializeService();
            var firstData = wizards.ActiveWizard.Data;

            Page.Close(WellknownPages.Previous);            // first page of the first wizard: stays
            Assert.Equal("welcome", Page.Name);
            Page.Close(WellknownPages.Next);                // "hidden" is not enlisted
            Assert.Equal("Details", Page.Name);
            Page.Close("WELCOME");                          // page names match ignoring case
            Assert.Equal("welcome", Page.Name);
            Page.Close(WellknownPages.Last);
            Page.Close(WellknownPages.Next);                // past the last page: into the next wizard
            Assert.Same(wizards.Wizards[1], wizards.ActiveWizard);
            Assert.Equal("start", Page.Name);
            Assert.Null(wizards.ActiveWizard.Data);         // "second" has no dataType
            Page.Close(WellknownPages.Previous);            // back into the first wizard, on new data
            Assert.Same(wizards.Wizards[0], wizards.ActiveWizard);
            Assert.NotSame(firstData, wizards.ActiveWizard.Data);
            Page.Close(WellknownPages.Skip);
            Assert.Equal("start", Page.Name);
            Page.Close("missing");                          // no such page: stays
            Assert.Equal("start", Page.Name);
            Page.Close(WellknownPages.GlobalFirst);
            Assert.Equal("welcome", Page.Name);
            Page.Close(WellknownPages.GlobalLast);
            Assert.IsType<FinishPage>(wizards.ActivePage);
        }

        [Fact]
        public void CancelledChangesKeepThePage()
        {
            wizards.InitializeService();
            wizards.ActivePageChanging += (s, e) => e.Cancel = Page.Name == "welcome";
            Page.Close(WellknownPages.Next);
            Assert.Equal("welcome", Page.Name);

            wizards.ActiveWizardChanging += (s, e) => e.Cancel = true;
            wizards.ActiveWizard = wizards.Wizards[1];
            Assert.Same(wizards.Wizards[0], wizards.ActiveWizard);
            Assert.Equal("welcome", Page.Name);
        }

        [Fact]
        public void CancelledWizardChangeKeepsTheLastPage()
        {
            wizards.InitializeService();
            Page.Close(WellknownPages.Last);
            wizards.ActiveWizardChanging += (s, e) => e.Cancel = true;
            Page.Close(WellknownPages.Next);                // past the last page, but the change to "second" is cancelled
            Assert.Same(wizards.Wizards[0], wizards.ActiveWizard);
            Assert.Equal("Details", Page.Name);
        }

        [Fact]
        public void MainWindowListsWizardsAndShowsTheActivePage()
        {
            StartWindow();
            var list = form.Controls.Find("listBox", true).OfType<ListBox>().Single();
            var host = form.Controls.OfType<WizardPageHost>().Single();

            Assert.Equal("ElvaRia Wizard", form.Text);
            Assert.Equal(new[] { "First", "Second" }, list.Items.Cast<object>().Select(list.GetItemText));
            Assert.Same(Page, host.Controls.Cast<Control>().Single());
            Assert.False(list.Enabled);                    // Navigatable setting is False
            wizards.Navigatable = false;                   // a page at work: Windows greys the close box (user32)
            wizards.Navigatable = true;

            wizards.ActiveWizard = wizards.Wizards[1];
            Application.DoEvents();
            Assert.Equal(1, list.SelectedIndex);
            Assert.Same(Page, host.Controls.Cast<Control>().Single());
        }

        [Fact]
        public void DirtyDataAsksBeforeItIsDiscarded()
        {
            StartWindow();
            ((TestData)wizards.ActiveWizard.Data).IsDirty = true;

            using (Answer("Cancel"))
                wizards.ActiveWizard = wizards.Wizards[1];
            Assert.Same(wizards.Wizards[0], wizards.ActiveWizard);

            using (Answer("Cancel"))
                form.Close();
            Assert.False(form.IsDisposed);

            using (Answer("OK"))
                wizards.ActiveWizard = wizards.Wizards[1];
            Assert.Same(wizards.Wizards[1], wizards.ActiveWizard);

            var messages = services.GetRequiredService<IMessageService>();
            using (Answer("Cancel"))
                Assert.Equal(DialogResult.Cancel, messages.ShowCancelWarnning());
            messages.HideCancelWarnning();                 // Windows closes stray boxes (user32); here none is looked for
            Assert.True(form.Visible);
        }

        [Fact]
        public void ElevatedPageIsEnlistedOnlyUnderUac()
        {
            var page = new ElevatedPage();
            ((IObjectWithSite)page).Site = services;
            page.LoadSettings(new XElement("settings", new XAttribute("title", "Elevate")));
            string following = null;
            page.Closed += (s, e) => following = page.FollowingPage;

            Assert.Equal(wizards.MayUnderUAC, page.IsEnlist);
            ((Button)page.Controls.Find("SkipButton", true).Single()).PerformClick();
            Assert.Equal(WellknownPages.Skip, following);
        }

        [Fact]
        public void StartRunsTheWizardUntilTheFinishPageExits()
        {
            Exception error = null;
            var clock = Stopwatch.StartNew();
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    var main = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
                    if (main == null) return;
                    timer.Stop();
                    try
                    {
                        var service = ((IObjectWithSite)main).Site.GetRequiredService<IWizardService>();
                        ((TestPage)service.ActivePage).Close(WellknownPages.GlobalLast);
                        ((Button)service.ActivePage.Control.Controls.Find("CancelButton", true).Single()).PerformClick();
                    }
                    catch (Exception ex)
                    {
                        error = ex;
                        main.Dispose();
                    }
                };
                timer.Start();
                // Program.Main: returns once the main form has closed.
                typeof(MainForm).Assembly.EntryPoint.Invoke(null, null);
            }
            Assert.Null(error);
            Assert.True(clock.Elapsed < TimeSpan.FromSeconds(30));
        }

        [Fact]
        public void ProgressControlsShowTheirImages()
        {
            using (var host = new Form())
            {
                var bar = new CycleProgressBar { Text = "Checking" };
                var images = new ImageListBox { SizeMode = ImageListBoxSizeMode.StretchImage };
                var asked = 0;
                images.EvaluateImage += (s, e) => { asked++; e.Image = new Bitmap(8, 8); };
                images.Items.Add("one");
                host.Controls.Add(bar);
                host.Controls.Add(images);
                host.Show();
                bar.Image = CycleProgressBarImage.Failure;
                images.Refresh();
                Application.DoEvents();

                Assert.NotNull(bar.Controls.OfType<PictureBox>().Single().Image);
                Assert.Equal("Checking", bar.Controls.OfType<Label>().Single().Text);
                Assert.True(asked > 0);
            }
        }
    }
}
