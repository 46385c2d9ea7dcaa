/*
 * Downloads activation data as XML from the configured licence HTTP servers and stops at the first
 * server whose response deserializes into ActivateData. For each server, the request runs on a
 * pool thread with up to three attempts, while the calling thread waits at most 30 seconds on an
 * event. Every server that gives no response or fails to parse adds a violation message, so
 * messages from earlier servers remain even when a later server succeeds; the cleanup action
 * clears them once data exists.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using ElvaRia.License;
using ElvaRia.ServiceModel;
using ElvaRia.Wizard.Library.Properties;
using ElvaRia.Wizard.Library.Proxy;
using ElvaRia.XSerialization;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class DownLoadFromHttpServerAction : ObjectWithSite, IAction
    {
        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            var logger = Site.GetService<ILogger>();
            // Nothing is done when the model already holds activation data.
            if (model.ActivateData == null)
            {
                try
                {
                    // Servers are tried in configuration order, and the loop breaks at the first
                    // one that returns true.
                    foreach (var server in Settings.Default.LicenseHttpServers)
                    {
                        if (DownloadFromHttpServer(model, server))
                            break;
                    }
                }
                catch(ThreadAbortException)
                {
                }
                catch (Exception e)
                {
                    // Per-server download and parse errors are caught inside
                    // DownloadFromHttpServer, so this handles only what escapes it.
                    logger.SafeLogError("DownloadLicense", e, "Download licences error");
                    model.Violation.HasViolation = true;
                    model.Violation.Message.Add("Failed to download licences from ElvaRia Licence Service.");
                }
            }
        }

        public void Rollback(IWizardData data)
        {
        }
        
        private bool DownloadFromHttpServer(ActivateModel model, string server)
        {
            bool downloaded = false;
            var logger = Site.GetService<ILogger>();
            Site.GetService<IStatusBarService>().SafeSetStatus("Downloading license from {0}.", server);
            // A trailing slash is added only when missing, so "srv" and "srv/" both yield
            // "srv/K1.cvlic?t=<ticks>" for key K1; the tick value makes each request URL differ.
            string url = server;
            if (!url.EndsWith("/"))
                url += "/";
            url += model.ActivateKey + ".cvlic";
            url += "?t=" + DateTime.Now.Ticks;
            logger.LogMessage("DowloadFromHttp", "Downloading licences from {0}.", url);
            // The worker signals this event in its finally block, so the wait is released even
            // after three failed attempts.
            var _waitHandler = new ManualResetEvent(false);
            var xml = new StringBuilder();
            // Running the request on a pool thread lets the wait below bound the total time; the
            // StringBuilder is shared with the worker and read only after the event is set.
            ThreadPool.QueueUserWorkItem(
                state =>
                    {
                        try
                        {
                            bool successful = false;
                            // Up to three attempts, each with a 6-second WebRequest.Timeout on
                            // getting the response; a failed attempt is logged and the next one
                            // starts.
                            for(int retries = 0; retries < 3 && !successful; retries++)
                                try
                                {
                                    System.Net.WebRequest wr = System.Net.WebRequest.Create(url);
                                    wr.Timeout = 6000;
                                    StreamReader sr = new StreamReader(wr.GetResponse().GetResponseStream());
                                    xml.Append(sr.ReadToEnd());
                                    successful = true;
                                }
                                catch (ThreadAbortException)
                                {
                                }
                                catch (Exception e)
                                {
                                    logger.SafeLogError("DowloadFromHttp", e, "An error occurs whilst downloading licences from {0}", url);
                                }
                        }
                        finally
                            {
                                _waitHandler.Set();
                            }
                    });
            // Parsing happens only when the worker finished within 30 seconds and produced a
            // non-empty body; a timeout or an empty body goes to the else branch as a download
            // failure.
            if (_waitHandler.WaitOne(30 * 1000) && xml.Length > 0)
            {
                try
                {
                    XElement ele = XElement.Parse(xml.ToString());
                    var xserializer = new XSerializer(typeof (ActivateData));
                    model.ActivateData = (ActivateData) xserializer.Deserialize(ele);
                    downloaded = true;
                }
                catch (ThreadAbortException)
                {
                }
                catch (Exception e)
                {
                    logger.SafeLogError("DowloadFromHttp", e,
                                        "An error occurs whilst parsing licences file which downloaded from {0}",
                        url);
                    model.Violation.HasViolation = true;
                    // A parse failure marks a violation but returns false, so Execute goes on to
                    // the next server.
                    model.Violation.Message.Add(string.Format("Faild to parse licences file which downloaded from {0}.", server));
                }
            }
            else
            {
                model.Violation.HasViolation = true;
                model.Violation.Message.Add(string.Format("Failed to download licences from {0}.", server));
            }
            // True only when deserialization succeeded; that is what ends the server loop in
            // Execute.
            return downloaded;
        }
    }
}
