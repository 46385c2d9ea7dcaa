/*
 * Turns an int into an access token: AcquireAccess atomically flips it from IDEL to BUSY, and
 * ReturnAccess flips it back, so one caller holds it at a time.
 */
namespace ElvaRia.Data.Local
{
    using System;
    using System.Threading;

    internal static class ThreadSafeAccessor
    {
        public const int IDEL = 0;
        public const int BUSY = 1;

        public static bool AcquireAccess(ref int accessToken, int timeout)
        {
            var hasAccess = false;
            DateTime? endTime = null;
            // A timeout of -1 means wait without limit. Otherwise the loop spins without sleeping
            // until the token frees or the local-clock deadline passes, and then it returns false.
            if (timeout != -1)
            {
                var now = DateTime.Now;
                endTime = now.AddMilliseconds(timeout);
            }

            do
            {
                hasAccess = (Interlocked.CompareExchange(ref accessToken, BUSY, IDEL)) == IDEL;
                if (!hasAccess && endTime.HasValue)
                {
                    var now = DateTime.Now;
                    if (now > endTime)
                        break;
                }
            }
            while (!hasAccess);
            return hasAccess;
        }

        public static bool AcquireAccess(ref int accessToken)
        {
            return AcquireAccess(ref accessToken, -1);
        }

        public static void ReturnAccess(ref int accessToken)
        {
            Interlocked.CompareExchange(ref accessToken, IDEL, BUSY);
        }
    }
}
