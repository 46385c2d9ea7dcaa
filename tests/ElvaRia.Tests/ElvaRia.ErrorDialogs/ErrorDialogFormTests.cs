using System.Windows.Forms;
using ElvaRia.ErrorDialogs;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    public class ErrorDialogFormTests
    {
        static ErrorDialogForm Show(ErrorDialogFormTypes type, string kbUrl)
        {
            var config = ErrorConfigs.DVRPublisherTranscodingErrorConfig;
            var form = new ErrorDialogForm(config.Code, config.Title, "ffmpeg failed", type, kbUrl, "ElvaRia Digital Video Recorder");
            form.Show();
            Application.DoEvents();
            return form;
        }

        static Control Find(Form form, string name)
        {
            var found = form.Controls.Find(name, true);
            return found.Length == 0 ? null : found[0];
        }

        [Fact]
        public void OKMain_OffersOnlyOK_AndShowsTheError()
        {
            using (var form = Show(ErrorDialogFormTypes.OKMain, ""))
            {
                Assert.Equal("ElvaRia Digital Video Recorder", form.Text);
                Assert.Contains(ErrorConfigs.DVRPublisherTranscodingErrorConfig.Code, Find(form, "codeLabel").Text);
                Assert.Equal("ffmpeg failed", Find(form, "messageTextBox").Text);
                Assert.NotNull(Find(form, "okButton"));
                Assert.Null(Find(form, "copyButton"));
                Assert.False(Find(form, "knowledgeBaseLinkLabel").Visible);
            }
        }

        [Fact]
        public void Normal_OffersCopy_AndTheLinkWhenAnArticleIsSet()
        {
            using (var form = Show(ErrorDialogFormTypes.Normal, "http://127.0.0.1/kb/1"))
            {
                Assert.NotNull(Find(form, "copyButton"));
                Assert.True(Find(form, "knowledgeBaseLinkLabel").Visible);
                Assert.True(form.ControlBox);
                Assert.Equal(FormWindowState.Normal, form.WindowState);
            }
        }

        [Fact]
        public void MinimizedNotClosable_StartsMinimisedWithoutCloseBox()
        {
            // Read before showing: without a window manager (Xvfb) X cannot iconify a window.
            using (var form = new ErrorDialogForm("GENERIC", "An error occurred.", "lost", ErrorDialogFormTypes.MinimizedNotClosable, null, "ElvaRia Publisher"))
            {
                Assert.Equal(FormWindowState.Minimized, form.WindowState);
                Assert.False(form.ControlBox);
            }
        }
    }
}
