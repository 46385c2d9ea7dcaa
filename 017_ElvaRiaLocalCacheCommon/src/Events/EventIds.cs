using ElvaRia.Eventer;

namespace ElvaRia.LocalCache.Common.Events
{
    /// <summary>
    /// Event ID Summary
    /// 100-200 = Auth/Session
    /// 200-300 = File Events
    /// </summary>
    public static class EventIds
    {
        // Authentication/Session
        public static EventId AuthenticationSuccess = new EventId(100);
        /// <summary>
        /// IDs must stay inside their band: 100-199 for auth, 200-299 for file events.
        /// </summary>
        public static EventId AuthenticationFailure = new EventId(101);

        // File Events
        public static EventId FileCreated = new EventId(200);
        /// <summary>
        /// Fields are writable static, so every user shares and can replace these IDs.
        /// </summary>
        public static EventId FileDeleted = new EventId(201);
    }
}
