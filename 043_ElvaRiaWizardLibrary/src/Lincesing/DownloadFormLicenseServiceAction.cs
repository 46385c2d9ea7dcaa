/*
 * Fetches activation data from the licence service when the model has none: first the data for the
 * key, then the libraries supported for the customer's country, then their content libraries. Each
 * of up to three attempts runs on a worker thread that the caller waits for with no time limit.
 * The loop stops as soon as a worker has stored data on the model.
 */
using System;
using System.Linq;
using System.Threading;
using CaptureAndConvert.Utilities;
using ElvaRia.License;
using ElvaRia.ServiceModel;
using ElvaRia.Wizard.Library.Proxy;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class DownloadFormLicenseServiceAction : ObjectWithSite, IAction
    {
        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            var logger = Site.GetService<ILogger>();
            if (model.ActivateData == null)
            {
                Site.GetService<IStatusBarService>().SafeSetStatus("Downloading licences from ElvaRia Activation Server.");
                // The condition re-checks ActivateData, which the worker sets only after all three
                // calls succeed, so a partial result never ends the retries.
                for (int i = 0; i < 3 && model.ActivateData == null; i++)
                {
                    AutoResetEvent waitHandler = new AutoResetEvent(false);
                    ThreadFactory.QueueUserWorkItem(
                        state =>
                        {
                            try
                            {
                                // Applies the proxy settings process-wide before each attempt's
                                // requests.
                                System.Net.WebRequest.DefaultWebProxy = UtilHelper.GetProxySettings();
                                ActivateData data_ = ActivateDataDownloader.GetData(model.ActivateKey);
                                string[] libs = ActivateDataDownloader.GetSupportedLibraries(data_.CustomInfo.Country);
                                data_.ContentLibraries = ActivateDataDownloader.GetContentLibraries(libs);
                                model.ActivateData = data_;
                            }
                            catch(ThreadAbortException)
                            {
                                return;
                            }
                            catch(Exception e)
                            {
                                logger.SafeLogError("DownloadLicence", e, "Download licences error");
                                model.Violation.HasViolation = true;
                                // The lambda reads i while the caller is blocked on WaitOne, so it
                                // sees the current attempt; the flag is set on every failure, but
                                // the message is added only after the third.
                                if (i == 2)
                                    model.Violation.Message.Add("Failed to download licences from ElvaRia Licence Service.");
                            }
                            finally { waitHandler.Set(); }
                        }, null);
                    waitHandler.WaitOne();
                }
            }
        }

        public void Rollback(IWizardData data)
        {
        }
    }
}
