using System.Threading;

namespace CaptureAndConvert.Utilities
{
    /// <summary>Makes the worker threads of the capture programs; callers set the thread up and start it.</summary>
    public static class ThreadFactory
    {
        public static Thread CreateThread(ThreadStart start)
        {
            return new Thread(start);
        }

        public static Thread CreateThread(ParameterizedThreadStart start)
        {
            return new Thread(start);
        }

        public static bool QueueUserWorkItem(WaitCallback callback)
        {
            return ThreadPool.QueueUserWorkItem(callback);
        }

        public static bool QueueUserWorkItem(WaitCallback callback, object state)
        {
            return ThreadPool.QueueUserWorkItem(callback, state);
        }
    }
}
