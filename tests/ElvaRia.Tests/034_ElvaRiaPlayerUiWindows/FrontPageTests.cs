using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Windows.Forms;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Controls.utilities;
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.Views;
using ElvaRia.Player.Ui.Windows.Views.FrontPagePanels;
using Xunit;

namespace ElvaRia.Tests.PlayerUiWindowsPart
{
    /// <summary>
    /// The player's front page as a host starts it: FrontPageViewController.AddFrontPagePanel on a
    /// form's container. Opened urls reach a recording xdg-open put first on PATH.
    /// </summary>
    [Collection("WinForms")]
    public class FrontPageTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "fp034_" + Guid.NewGuid().ToString("N"));
        private readonly string opened;
        private readonly string oldPath = Environment.GetEnvironmentVariable("PATH");
        private readonly Form form = new Form { Width = 1000, Height = 800 };
        private readonly Panel container = new Panel { Width = 900, Height = 700 };

        public FrontPageTests()
        {
            Directory.CreateDirectory(dir);
            opened = Path.Combine(dir, "opened.txt");
            string script = Path.Combine(dir, "xdg-open");
            File.WriteAllText(script, "#!/bin/sh\necho \"$1\" >> '" + opened + "'\n");
            Process.Start("chmod", "+x \"" + script + "\"").WaitForExit();
            Environment.SetEnvironmentVariable("PATH", dir + ":" + oldPath);
            form.Controls.Add(container);
            form.Show();
            UiInvokerExtension.SetBaseForm(form);
            Application.DoEvents();
        }

        public void Dispose()
        {
            UiInvokerExtension.SetBaseForm(null);
            Environment.SetEnvironmentVariable("PATH", oldPath);
            form.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static void Pump(Func<bool> done, int ms = 10000)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < ms)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            Assert.True(done(), "timed out");
        }

        private static T Find<T>(Control parent, string name) where T : Control => (T)parent.Controls.Find(name, true).First();

        private static void Click(Control control) =>
            typeof(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(control, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0) });

        /// <summary>Clicks the control and returns the url the browser was started with.</summary>
        private string Open(Control control)
        {
            File.Delete(opened);
            Click(control);
            Pump(() => File.Exists(opened) && File.ReadAllText(opened).EndsWith("\n"));
            return File.ReadAllText(opened).Trim();
        }

        private class OnlineInfo : IOnlineInfoManager
        {
            public Func<SsoUrl> Answer;
            public volatile bool Asked;
            public SsoUrl GetSsoUrl()
            {
                try { return Answer(); } finally { Asked = true; }
            }
            public OnlineUrl GetOnlineUrl(string trackingCode) => null;
        }

        /// <summary>An online panel whose host registers the manager; returns the url its picture opens.</summary>
        private string OnlinePanelLink(Func<SsoUrl> answer)
        {
            var info = new OnlineInfo { Answer = answer };
            var services = new ServiceContainer();
            services.AddService(typeof(IOnlineInfoManager), info);
            var panel = new FrontPageOnlinePanel();
            container.Controls.Add(panel);
            panel.InitializeServices(services);
            Pump(() => info.Asked);
            Thread.Sleep(100);
            Application.DoEvents();
            return Open(Find<PictureBox>(panel, "picOnline"));
        }

        [Fact]
        public void AddFrontPagePanel_ShowsThePanelOnTop_AndFollowsTheContainer()
        {
            container.Controls.Add(new Label());
            var controller = new FrontPageViewController(new ServiceContainer());
            controller.AddFrontPagePanel(container, 10, 20, 817, 612);

            Control panel = container.Controls[0];
            Assert.IsType<FrontPagePanel>(panel);
            Assert.Equal(new Rectangle(20, 10, 817, 612), panel.Bounds);

            container.Size = new Size(1634, 1224);
            Assert.Equal(new Size(1634, 1224), panel.Size);

            controller.HidePanel();
            Assert.False(panel.Visible);
            controller.ShowPanel();
            Assert.True(panel.Visible);

            var partial = new FrontPageViewController(new ServiceContainer()) { TrainingSectionVisible = false };
            partial.AddFrontPagePanel(container, 0, 0, 400, 300);
            Assert.IsType<FrontPagePartialAppOnlineInfoPanel>(container.Controls[0]);
        }

        [Fact]
        public void LayoutControllers_ScaleTheSubPanelsToTheContainer()
        {
            container.Size = new Size(817, 612);
            new FrontPageViewController(new ServiceContainer()).AddFrontPagePanel(container, 0, 0, 817, 612);
            Control core = Find<Control>(container, "pnlCore");
            Control training = Find<Control>(core, "pnlTraning");
            Control app = Find<Control>(core, "pnlApp");
            Control online = Find<Control>(core, "pnlOnline");
            Control info = Find<Control>(core, "pnlInfo");
            Size appBefore = app.Size;
            int plateBefore = Find<PictureBox>(app, "picPlate").Width;

            container.Size = new Size(1634, 1224);

            // The core keeps its 15-pixel gaps between the panels it scales.
            Assert.Equal(training.Bottom + 15, app.Top);
            Assert.Equal(app.Right + 15, online.Left);
            Assert.Equal(online.Bottom + 15, info.Top);
            Assert.InRange(app.Width, 2 * appBefore.Width, 2 * appBefore.Width + 20);
            Assert.InRange(app.Height, 2 * appBefore.Height, 2 * appBefore.Height + 20);
            // The app panel's own layout grew its picture with it.
            Assert.True(Find<PictureBox>(app, "picPlate").Width > 3 * plateBefore / 2);
        }

        [Fact]
        public void ClickOnLinkedPicture_OpensItsUrl()
        {
            new FrontPageViewController(new ServiceContainer()).AddFrontPagePanel(container, 0, 0, 817, 612);

            Assert.Equal(FrontPageUrls.appPlate, Open(Find<PictureBox>(container, "picPlate")));
            Assert.Equal(Cursors.Hand, Find<PictureBox>(container, "picPlate").Cursor);
        }

        [Fact]
        public void OnlinePicture_OpensTheSingleSignOnUrl()
        {
            Assert.Equal("http://localhost/sso?ticket=7", OnlinePanelLink(() => new SsoUrl { Available = true, Url = "http://localhost/sso?ticket=7" }));
        }

        [Fact]
        public void UnavailableEmptyOrFailingSso_KeepsTheDefaultLink()
        {
            Assert.Equal(FrontPageUrls.onlinePlate, OnlinePanelLink(() => new SsoUrl { Available = false, Url = "http://localhost/sso" }));
            Assert.Equal(FrontPageUrls.onlinePlate, OnlinePanelLink(() => new SsoUrl { Available = true, Url = "" }));
            Assert.Equal(FrontPageUrls.onlinePlate, OnlinePanelLink(() => throw new InvalidOperationException("offline")));
        }

        [Fact]
        public void SocialMediaIconsAndTrainingPortraits_OpenTheirUrls()
        {
            new FrontPageViewController(new ServiceContainer()).AddFrontPagePanel(container, 0, 0, 817, 612);

            foreach (string name in new[] { "Facebook", "Twitter", "YouTube", "LinkedIn" })
                Assert.NotNull(Find<PictureBox>(container, "pic" + name).BackgroundImage);
            Assert.Equal(FrontPageUrls.socialMediaPlateYouTube, Open(Find<PictureBox>(container, "picYouTube")));

            Control teachers = Find<Control>(container, "pnlPortrait1");
            Assert.Equal(FrontPageStrings.portraitTitleTeachers, ((TraningPanelPortrait)teachers).PortraitName);
            Assert.NotNull(TrainingPortaits.GetPortraitImage(TrainingPortaits.PortraitOptions.Teacher));
            Assert.Equal(ColorTranslator.FromHtml(FrontPageColors.trainingTitleTextColor), TrainingPortaits.GetPortraitTitleTextColor(TrainingPortaits.PortraitOptions.Teacher));
            Assert.Equal(FrontPageUrls.trainingPortraitTeachers, Open(teachers.Controls.OfType<PictureBox>().First()));
        }

        [Fact]
        public void ReRegisteringAControl_OnlyChangesItsUrl()
        {
            var picture = new PictureBox();
            container.Controls.Add(picture);
            var urls = new UrlLinkedControlViewController(new ServiceContainer());
            urls.RegisterControl(picture, "http://localhost/one");
            urls.RegisterControl(picture, "http://localhost/two");

            // One handler: a click starts the browser once, on the new url.
            Assert.Equal("http://localhost/two", Open(picture));
            Thread.Sleep(300);
            Assert.Single(File.ReadAllLines(opened));
        }

        [Fact]
        public void BorderColour_IsDrawnOnlyForACodeWithHash()
        {
            Assert.Equal(ColorTranslator.FromHtml(FrontPageColors.panelBorderColor).ToArgb(), EdgePixel().ToArgb());

            FieldInfo manager = typeof(FrontPageColors).GetField("resourceMan", BindingFlags.NonPublic | BindingFlags.Static);
            object original = manager.GetValue(null);
            manager.SetValue(null, new PlainColors());
            try
            {
                Assert.Equal(Color.White.ToArgb(), EdgePixel().ToArgb());
            }
            finally
            {
                manager.SetValue(null, original);
            }
        }

        private class PlainColors : ResourceManager
        {
            public override string GetString(string name, System.Globalization.CultureInfo culture) => "C0C0C0";
        }

        private Color EdgePixel()
        {
            using (var panel = new FrontPageTrainingPanel())
            using (var bitmap = new Bitmap(panel.Width, panel.Height))
            {
                container.Controls.Add(panel);
                panel.DrawToBitmap(bitmap, new Rectangle(0, 0, panel.Width, panel.Height));
                return bitmap.GetPixel(0, 0);
            }
        }

        [Fact]
        public void PanelInfo_RoundsScaleToOneDigit_AndSizesToWholePixels()
        {
            Assert.Equal(1.8, PanelInfo.GetScale(1920, 1080));
            Assert.Equal(1.778, PanelInfo.GetScale(1920, 1080, 3));
            Assert.Equal(178, PanelInfo.GetWidth(100, 1.778));
            Assert.Equal(56, PanelInfo.GetHeight(100, 1.778));
        }

        [Fact]
        public void ListViewController_DrawsSelectedRowsInItsColours()
        {
            var list = new ListView2 { View = View.Details, Width = 200, Height = 100 };
            list.Columns.Add("a", 50);
            list.Columns.Add("b", 100);
            list.Items.Add(new ListViewItem(new[] { "x", "y" }));
            container.Controls.Add(list);
            list.Items[0].Selected = true;
            var views = new ListViewUiViewController(new ServiceContainer());
            views.Register(list, new ListViewUiViewController.ListViewInfo
            {
                SelectedBackgroundColor = Color.Red,
                SelectedForegroundColor = Color.White
            });
            Assert.True(list.OwnerDraw);

            using (var bitmap = new Bitmap(100, 20))
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                var sub = list.Items[0].SubItems[1];
                var e = new DrawListViewSubItemEventArgs(g, new Rectangle(0, 0, 100, 20), list.Items[0], sub, 0, 1, list.Columns[1], ListViewItemStates.Selected);
                typeof(ListView).GetMethod("OnDrawSubItem", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(list, new object[] { e });
                Assert.False(e.DrawDefault);
                Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(95, 2).ToArgb());
            }
        }

        [Fact]
        public void SlimProgressBars_ShowTheValueAndRunTheMarquee()
        {
            var bar = new SlimProgressBar { Width = 400, Height = 10 };
            container.Controls.Add(bar);
            bar.Value = 25;
            PictureBox fore = Find<PictureBox>(bar, "picForeground");
            Assert.Equal(100, fore.Width);
            Assert.Throws<ArgumentOutOfRangeException>(() => bar.Value = 101);

            bar.Style = ProgressBarStyle.Marquee;
            Pump(() => fore.Width > 30);

            var bar2 = new SlimProgressBar2 { Width = 200, Height = 10 };
            container.Controls.Add(bar2);
            bar2.Value = 50;
            using (var bitmap = new Bitmap(200, 10))
            {
                bar2.DrawToBitmap(bitmap, new Rectangle(0, 0, 200, 10));
                Assert.Equal(UiColors.Control.ToArgb(), bitmap.GetPixel(90, 5).ToArgb());
                Assert.Equal(UiColors.ControlBackground.ToArgb(), bitmap.GetPixel(110, 5).ToArgb());
            }
        }
    }
}
