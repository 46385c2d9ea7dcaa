namespace ElvaRia.Library.DownloadService.Host
{
    using System.Net;

    using Microsoft.Win32;

    public class ProxyUtil
    {
        /// <summary>
        /// Getting the current proxy settings for making web request.
        /// </summary>
        /// <returns>the current proxy for making web request</returns>
        public static IWebProxy GetCurrentProxySettings()
        {
            IWebProxy result = null;
            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                result = helper.GetCurrentProxy();
            }
            return result;
        }
    }
}
