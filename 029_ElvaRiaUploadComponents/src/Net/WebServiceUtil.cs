using System;
using System.Net;
using System.Reflection;
using System.Threading;

namespace ElvaRia.Upload.Components.Net
{
    /// <summary>
    /// Runs a web service call on its own thread and retries it when the network fails.
    /// </summary>
    public static class WebServiceUtil
    {
        private const int RETRY_DELAY = 3000; // milliseconds

        /// <summary>
        /// Calls method with args. A WebException is retried until MaxNumberOfRequestTry calls have
        /// failed, then rethrown; any other exception of the call is rethrown at once.
        /// </summary>
        public static T MakeWebServiceCall<T>(Delegate method, params object[] args)
        {
            int maxTries = Math.Max(1, Properties.Settings.Default.MaxNumberOfRequestTry);
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    return (T)InvokeInThread(method, args);
                }
                catch (WebException)
                {
                    if (attempt >= maxTries)
                    {
                        throw;
                    }
                    Thread.Sleep(RETRY_DELAY);
                }
            }
        }

        private static object InvokeInThread(Delegate method, object[] args)
        {
            object result = null;
            Exception error = null;
            var worker = new Thread(() =>
            {
                try
                {
                    result = method.DynamicInvoke(args);
                }
                catch (TargetInvocationException e)
                {
                    error = e.InnerException;
                }
                catch (Exception e)
                {
                    error = e;
                }
            });
            worker.IsBackground = true;
            worker.Start();
            worker.Join();

            if (error != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(error).Throw();
            }
            return result;
        }
    }
}
