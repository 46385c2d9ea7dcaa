using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading.Tasks;
using System.Windows.Forms;
using ElvaRia.CvControls;
using Xunit;

namespace ElvaRia.Tests.CvControlsPart
{
    public class CvControlsTests
    {
        private class Probe : UiUtilBase
        {
            public static bool Valid(object value, Type type) => ValidParameter(value, type);
        }

        // Runs work on a worker thread while this (the controls') thread pumps messages, so the
        // helpers have to marshal onto it.
        private static T OnWorker<T>(Func<T> work)
        {
            Task<T> task = Task.Run(work);
            DateTime limit = DateTime.UtcNow.AddSeconds(20);
            while (!task.IsCompleted && DateTime.UtcNow < limit)
                Application.DoEvents();
            Assert.True(task.IsCompleted, "worker did not finish");
            return task.Result;
        }

        private static Panel NewPanel()
        {
            var panel = new Panel();
            panel.CreateControl();
            Assert.NotEqual(IntPtr.Zero, panel.Handle);
            return panel;
        }

        [Fact]
        public void UpdateControlContent_FromWorker_SetsPropertiesAndAddsChild()
        {
            using (Panel panel = NewPanel())
            {
                var child = new Label();
                OnWorker(() =>
                {
                    Assert.True(panel.InvokeRequired);
                    UiUtilBase.UpdateControlContent(panel, new UiEventArgs("Text", null, "changed"));
                    UiUtilBase.UpdateControlContent(panel, new UiEventArgs("Enabled", null, false));
                    UiUtilBase.UpdateControlContent(panel, new UiEventArgs("Controls", "Add", child));
                    return 0;
                });
                Assert.Equal("changed", panel.Text);
                Assert.False(panel.Enabled);
                Assert.Same(panel, child.Parent);
            }
        }

        [Fact]
        public void UpdateControlContent_NoWait_QueuesTheChange()
        {
            using (Panel panel = NewPanel())
            {
                // Fire-and-forget returns while this thread pumps nothing; the change runs at the next pump.
                Task task = Task.Run(() => UiUtilBase.UpdateControlContent(panel, new UiEventArgs("Text", null, "later", false)));
                Assert.True(task.Wait(10000));
                Assert.Equal("", panel.Text);
                for (int i = 0; i < 50 && panel.Text != "later"; i++)
                    Application.DoEvents();
                Assert.Equal("later", panel.Text);
                UiUtilBase.UpdateControlContent(panel, new UiEventArgs { Member = "Text", Value = "member" });
                Assert.Equal("member", panel.Text);
            }
        }

        [Fact]
        public void PerformControlAction_ReturnsMethodResult_AndCallsActionOnControl()
        {
            using (Panel panel = NewPanel())
            {
                var child = new Button();
                Assert.False((bool)OnWorker(() => UiUtilBase.PerformControlAction(panel, new UiEventArgs("Controls", "Contains", child))));
                panel.Controls.Add(child);
                Assert.True((bool)OnWorker(() => UiUtilBase.PerformControlAction(panel, new UiEventArgs("Controls", "Contains", child))));
                UiUtilBase.PerformControlAction(child, new UiEventArgs { Action = "Dispose" });
                Assert.True(child.IsDisposed);
            }
        }

        [Fact]
        public void UnknownMembers_ThrowFromPerformControlAction_ButNotFromUpdateControlContent()
        {
            using (Panel panel = NewPanel())
            {
                Assert.Throws<MissingMethodException>(() => UiUtilBase.PerformControlAction(panel, new UiEventArgs(null, "NoSuchMethod", null)));
                Assert.Throws<MissingMemberException>(() => UiUtilBase.PerformControlAction(panel, new UiEventArgs("NoSuchProperty", null, 1)));
                UiUtilBase.UpdateControlContent(panel, new UiEventArgs("NoSuchProperty", null, 1));
            }
        }

        [Fact]
        public void GetControlProperty_ReadsOnTheControlsThread()
        {
            using (Panel panel = NewPanel())
            {
                panel.Text = "title";
                Assert.Equal("title", OnWorker(() => UiUtilBase.GetControlProperty<string>(panel, "Text")));
            }
        }

        [Fact]
        public void ValidParameter_NeedsNonNullValueOfType()
        {
            Assert.True(Probe.Valid(new Form(), typeof(Control)));
            Assert.False(Probe.Valid(null, typeof(Control)));
            Assert.False(Probe.Valid("text", typeof(Control)));
        }

        [Fact]
        public void GradientLabel_PaintsGradientFromBeginToEndColor()
        {
            using (var label = new GradientLabel { BeginColor = Color.Red, EndColor = Color.Blue, LinearGradientMode = LinearGradientMode.Vertical, CornerRadius = 0, Size = new Size(60, 40), Text = "" })
            using (var bitmap = new Bitmap(60, 40))
            {
                label.DrawToBitmap(bitmap, new Rectangle(0, 0, 60, 40));
                Color top = bitmap.GetPixel(30, 0), bottom = bitmap.GetPixel(30, 39);
                Assert.True(top.R > 200 && top.B < 60, "top " + top);
                Assert.True(bottom.B > 200 && bottom.R < 60, "bottom " + bottom);
                // A rounded label leaves its corners in BackColor.
                label.CornerRadius = 15;
                label.BackColor = Color.Lime;
                label.DrawToBitmap(bitmap, new Rectangle(0, 0, 60, 40));
                Assert.Equal(Color.Lime.ToArgb(), bitmap.GetPixel(0, 0).ToArgb());
                Assert.True(bitmap.GetPixel(30, 2).R > 150, "rounded top " + bitmap.GetPixel(30, 2));
            }
        }
    }
}
