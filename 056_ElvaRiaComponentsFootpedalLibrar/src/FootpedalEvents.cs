/*
 * Holds process-wide press and release handlers that every Footpedal invokes through the internal
 * fields. Subscribing and unsubscribing take a lock, so concurrent changes to the combined
 * delegates are not lost.
 */
namespace ElvaRia.Components.FootpedalLibrary {
    public static class FootpedalEvents
    {
        private static readonly object lockTarget = new object();

        internal static ButtonPressHandler   _buttonPress;
        internal static ButtonReleaseHandler _buttonRelease;

        // Events...
        public static event ButtonPressHandler ButtonPress
        {
            add    { lock (lockTarget) _buttonPress += value; }
            remove { lock (lockTarget) _buttonPress -= value; }
        }
        public static event ButtonReleaseHandler ButtonRelease
        {
            add    { lock (lockTarget) _buttonRelease += value; }
            remove { lock (lockTarget) _buttonRelease -= value; }
        }
    }
}
