using System;
using System.IO;
using System.Net;
using System.Text;

namespace ElvaRia.Upload.Components.Net
{
    /// <summary>
    /// Describes an HTTP response for the log and the progress messages.
    /// </summary>
    public static class WebResponseUtil
    {
        /// <summary>
        /// The status line, the headers and the body text, each when asked for. A body that can no
        /// longer be read (the response was closed) is left out.
        /// </summary>
        public static string GetResponseMessage(HttpWebResponse response, bool includeStatus, bool includeHeaders, bool includeContent)
        {
            if (response == null)
            {
                return string.Empty;
            }

            var message = new StringBuilder();
            if (includeStatus)
            {
                message.AppendFormat("Status: {0} {1}", (int)response.StatusCode, response.StatusDescription).AppendLine();
            }
            if (includeHeaders)
            {
                foreach (string key in response.Headers.AllKeys)
                {
                    message.AppendFormat("{0}: {1}", key, response.Headers[key]).AppendLine();
                }
            }
            if (includeContent)
            {
                try
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        message.AppendLine(reader.ReadToEnd());
                    }
                }
                catch (Exception e) when (e is ObjectDisposedException || e is ArgumentException || e is IOException || e is WebException || e is ProtocolViolationException)
                {
                }
            }
            return message.ToString().TrimEnd();
        }
    }
}
