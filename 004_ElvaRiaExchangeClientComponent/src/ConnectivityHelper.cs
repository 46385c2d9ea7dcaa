/*
 * Reads the current proxy through a disposable utility object and returns it, or returns null
 * after logging if the lookup throws. The token manager assigns this result as the process-wide
 * default web proxy before each token request.
 */
using System;
using System.Net;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Exchange.Client.Component
{
    public class ConnectivityHelper
    {
        /// <summary>
        /// Gets the proxy settings.
        /// </summary>
        public static IWebProxy GetProxySettings()
        {
            IWebProxy webProxy = null;
            try
            {
                using (CvNetEx cvNetEx = new CvNetEx())
                {
                    webProxy = cvNetEx.GetCurrentProxy();
                }
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, "An error occurred while getting publisher's proxy settings.", "{CA57BABC-62A5-41C4-898E-D98537D4D067}");
            }

            return webProxy;
        }
    }
}
