/*
 * Runs the proxy connection test as a wizard page. OnActive turns off wizard navigation and starts
 * a background thread that first checks the local network. If the network is up and the model's
 * script check passes, that thread tests each configured website at the same time, each on its own
 * thread and progress bar. Failures collect in the model's Violation, and worker threads change
 * controls only through Invoke. When testing ends, EndTesting restores navigation and either shows
 * the result buttons, saving the model if no violation was recorded, or closes the page as
 * cancelled; Cancel aborts the testing thread, which aborts and joins the site threads.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Net;
using System.Linq;
using System.Xml.Linq;
using System.Windows.Forms;
using System.Net.NetworkInformation;
using CaptureAndConvert.Utilities;
using ElvaRia.ServiceModel;

namespace ElvaRia.Wizard.Library.Proxy
{
    public partial class ProxyTesingPage : WizardPageTemplate
    {
        /// <summary>
        /// Slot 0 is the network check, and website N (counted from 1 in settings order) uses slot
        /// N, so the nine bars leave room for eight websites.
        /// </summary>
        private CycleProgressBar[] _progressBars;
        private ProxySettingsModel _model;
        /// <summary>
        /// TestWebSites reads the website elements of this XML, so LoadSettings has to run before
        /// OnActive starts testing.
        /// </summary>
        private XElement _settings;
        private Thread _testingThread;

        public ProxyTesingPage()
        {
            InitializeComponent();
            _progressBars = new CycleProgressBar[] { cycleProgressBar1, cycleProgressBar2, cycleProgressBar3, cycleProgressBar4, cycleProgressBar5, cycleProgressBar6, cycleProgressBar7, cycleProgressBar8, cycleProgressBar9 };
        }

        /// <summary>
        /// Resets the page for a new run: result buttons hidden, bars hidden and set back to
        /// Processing, and earlier violations cleared so an old failure can't block this run's
        /// save. data must be a ProxySettingsModel, or the cast throws.
        /// </summary>
        public override void LoadData(IWizardData data)
        {
            ProxyButton.Visible = BackButton.Visible = NextButton.Visible = false;
            CancelButton.Visible = true;

            foreach (var cpBar in _progressBars)
            {
                cpBar.Visible = false;
                cpBar.Image = CycleProgressBarImage.Processing;
            }

            this._model = (ProxySettingsModel)data;
            this._model.Violation.HasViolation = false;
            this._model.Violation.Message.Clear();
            CancelButton.Enabled = true;
            base.LoadData(data);
        }

        public override void LoadSettings(XElement settings)
        {
            this._settings = settings;
        }

        public override void OnActive()
        {
            // Navigation stays off until EndTesting turns it back on.
            Services.GetRequiredService<IWizardService>().Navigatable = false;
            // Testing runs off the UI thread, so every control change below goes through Invoke,
            // which needs this page's handle also before the host first shows the page.
            CreateControl();
            _testingThread = ThreadFactory.CreateThread(this.TestConnection);
            _testingThread.Start();
        }

        /// <summary>
        /// Invoked on the UI thread from TestConnection's finally block, so it runs after every
        /// outcome, cancellation included. Settings are saved only if no check recorded a
        /// violation, so a failed test leaves the stored settings as they were.
        /// </summary>
        private void EndTesting()
        {
            Services.GetRequiredService<IWizardService>().Navigatable = true;
            Services.GetRequiredService<IMessageService>().HideCancelWarnning();

            if (!_model.Cancelled)
            {
                CancelButton.Visible = false;
                ProxyButton.Visible = BackButton.Visible = NextButton.Visible = true;
                if (!_model.Violation.HasViolation)
                {
                    _model.Save();
                }
            }
            else
            {
                OnClosed(WellknownPages.Cancelled);
            }
        }

        /// <summary>
        /// The progress monitor switches to Marquee for the whole run and is set back to Normal in
        /// the finally block on every exit path.
        /// </summary>
        private void TestConnection()
        {
            var progressMonitor = Services.GetService<IProgressMonitor>();
            if(progressMonitor != null)
                progressMonitor.Style = ProgressMonitorStyle.Marquee;
            try
            {
                Invoke(new MethodInvoker(() =>
                {
                    CancelButton.Enabled = true;
                }));
                var domainNameCheckingBar = _progressBars[0];
                Invoke(new MethodInvoker(() =>
                {
                    domainNameCheckingBar.Text = String.Format("Checking local network.");
                    domainNameCheckingBar.Visible = true;
                }));
                bool isNetworkAvailable = false;
                var logger = Services.GetService<ILogger>();
                try
                {
                    // A false result records a violation, and the script check and website tests
                    // below are then skipped.
                    isNetworkAvailable = NetworkInterface.GetIsNetworkAvailable();
                    Invoke(new MethodInvoker(() =>
                    {
                        if (isNetworkAvailable)
                        {
                            logger.SafeLogMessage("Proxy", "Network is available.");

                            domainNameCheckingBar.Image = CycleProgressBarImage.Success;
                        }
                        else
                        {
                            logger.SafeLogMessage("Proxy", "Network is not available.");

                            domainNameCheckingBar.Image = CycleProgressBarImage.Failure;
                            _model.Violation.HasViolation = true;
                            _model.Violation.Message.Add("Network is not available.");
                        }
                    }));
                }
                catch(ThreadAbortException)
                {
                }
                catch(Exception ex)
                {
                    Invoke(new MethodInvoker(() =>
                    {
                        domainNameCheckingBar.Text = "Failed to check network status.";
                        domainNameCheckingBar.Image = CycleProgressBarImage.Failure;
                    }));
                    logger.SafeLogError("Proxy", ex, "Failed to check network status.");
                    _model.Violation.HasViolation = true;
                    _model.Violation.Message.Add("Failed to check network status.");
                }

                if (isNetworkAvailable)
                {
                    // IsPacScriptAvailable returns true for disabled or manual proxies, so this
                    // branch stops the run only when an auto-configuration script can't be
                    // fetched.
                    if (_model != null && _model.IsPacScriptAvailable(_model.AutoScript))
                    {
                        TestWebSites();
                    }
                    else
                    {
                            logger.SafeLogMessage("Proxy", "Proxy server is invalid.");
                            _model.Violation.HasViolation = true;
                            _model.Violation.Message.Add("Proxy server is invalid.");
                            System.Windows.Forms.MessageBox.Show("The proxy automatic configuration is not reachable. Please check your proxy settings."
                            , "Invaid Proxy Server Settings");
                    }
                }
            }
            catch(ThreadAbortException )
            {
                // Reached when CancelButton_Click aborts this thread; a ThreadAbortException is
                // rethrown at the end of every catch, so an abort inside the network check or
                // TestWebSites also ends up here.
                _model.Violation.HasViolation = true;
                _model.Violation.Message.Add("User cancelled testing.");
            }
            finally
            {
                if (progressMonitor != null)
                    progressMonitor.Style = ProgressMonitorStyle.Normal;
                // Hands EndTesting to the UI thread whatever the outcome.
                Invoke(new MethodInvoker(EndTesting));
            }
        }
        /// <summary>
        /// Packs a website element with its bar index into the single object a parameterized thread
        /// start accepts.
        /// </summary>
        private struct TestData
        {
            public XElement Element;
            public int index;
        }

        /// <summary>
        /// Starts one thread per website element in the wizard namespace, then joins them all. If
        /// this thread is aborted while waiting, it aborts every worker and joins them before the
        /// abort carries on up to TestConnection.
        /// </summary>
        private void TestWebSites()
        {
            var ns = (XNamespace)Consts.WizardNamespace;
            var logger = Services.GetService<ILogger>();
            var theads = new List<Thread>();
            try
            {
                // Starts at 1 because bar 0 belongs to the network check.
                var index = 1;
                foreach (var webSite in _settings.Elements(ns + "website"))
                {
                    var data = new TestData() { Element = webSite, index = index };
                    Thread worker = ThreadFactory.CreateThread((d) =>
                    {
                        TestWebSite(((TestData)d).index, ((TestData)d).Element);
                    });
                    theads.Add(worker);
                    worker.Start(data);
                    index++;
                }

                foreach (Thread worker in theads)
                {
                    worker.Join();
                }
            }
            catch (ThreadAbortException)
            {
                foreach (Thread worker in theads)
                {
                    worker.Abort();
                }

                foreach (Thread worker in theads)
                {
                    worker.Join();
                }
            }
        }

        /// <summary>
        /// Tries the site up to three times and stops at the first success. Each try runs
        /// GetResponse on a pool work item and waits at most 15 seconds, on top of the request's
        /// own 10-second timeout. A violation is added and the bar set to Failure only after all
        /// three tries fail.
        /// </summary>
        private void TestWebSite(int index, XElement site)
        {
            var logger = Services.GetService<ILogger>();
            var bar = _progressBars[index];
            // A culture-specific attribute comes first, e.g. url-fr-FR under the fr-FR culture,
            // and the plain url attribute is used when it is missing or empty.
            var url = (string)site.Attribute("url-" + Thread.CurrentThread.CurrentCulture.ToString());
            if (string.IsNullOrEmpty(url))
                url = (string)site.Attribute("url");
            var name = (string)site.Attribute("name");
            Invoke(new MethodInvoker(() =>
            {
                bar.Text = String.Format("Checking connection to {0}.", name);
                bar.Visible = true;
            }));

            logger.SafeLogMessage("Proxy", "Checking connection {0} ({1}).", name, url);

            // One proxy serves all three tries; null, as when the proxy is disabled, makes the
            // request go without a proxy.
            var proxy = _model.CreateProxy(url);

            // Shared with each try's work item, which only ever sets Success to true, and that
            // ends the retry loop.
            var result = new TestResult();
            var success = false;
            for (int i = 0; i < 3 && !success; ++i)
            {
                var req = WebRequest.Create(url);
                try
                {
                    var method = (string)site.Attribute("method");
                    if (!string.IsNullOrEmpty(method))
                        req.Method = method;

                    req.Proxy = proxy;
                    req.Timeout = 10 * 1000;

                    ManualResetEvent waitHandler = new ManualResetEvent(false);
                    ThreadFactory.QueueUserWorkItem(o =>
                    {
                        var testResult = (TestResult)o;
                        try
                        {
                            using (req.GetResponse())
                            {
                            }
                            testResult.Success = true;
                        }
                        catch (ThreadAbortException)
                        {
                        }
                        catch (Exception ex)
                        {
                            logger.LogError("Proxy", ex, "Failed to connect to {0} ({1}).", name, url);
                        }
                        finally
                        {
                            waitHandler.Set();
                        }
                    }, result);

                    // A timed-out wait leaves success false for this try, although the work item
                    // may still finish later.
                    waitHandler.WaitOne(15 * 1000);

                    success = result.Success;

                    // Failure is not shown after a single failed try, so the bar stays on
                    // Processing while retries remain.
                    if (success)
                    {
                        Invoke(new MethodInvoker(() =>
                        {
                            bar.Image = CycleProgressBarImage.Success;
                        }));
                    }
                }
                catch (ThreadAbortException)
                {
                    Invoke(new MethodInvoker(() =>
                    {
                        bar.Image = CycleProgressBarImage.Failure;
                    }));
                }
            }

            if (!success)
            {
                _model.Violation.HasViolation = true;
                _model.Violation.Message.Add(string.Format("Failed to connect to {0}.", name));
                Invoke(new MethodInvoker(() =>
                {
                    bar.Image = CycleProgressBarImage.Failure;
                }));
            }
        }

        /// <summary>
        /// A reference type, so the waiting thread reads the Success value the work item set before
        /// signalling the event.
        /// </summary>
        private class TestResult
        {
            public bool Success;
        }

        /// <summary>
        /// Acts only while testing is running and the user confirms; Cancelled is set before Abort
        /// so that EndTesting takes the cancelled path.
        /// </summary>
        private void CancelButton_Click(object sender, EventArgs e)
        {
            if(_testingThread != null && _testingThread.IsAlive)
            {
                if(Services.GetRequiredService<IMessageService>().ShowCancelWarnning() == System.Windows.Forms.DialogResult.OK)
                {
                    _model.Cancelled = true;
                    CancelButton.Enabled = false;
                    _testingThread.Abort();
                }
            }
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            _model.ShowProxySettings = false;
            OnClosed(WellknownPages.Next);
        }

        private void BackButton_Click(object sender, EventArgs e)
        {
            _model.ShowProxySettings = false;
            OnClosed(WellknownPages.Previous);
        }

        /// <summary>
        /// Moves to the next page like Next, and differs only in setting ShowProxySettings to true.
        /// </summary>
        private void ProxyButton_Click(object sender, EventArgs e)
        {
            _model.ShowProxySettings = true;
            OnClosed(WellknownPages.Next);
        }
    }
}
