namespace ElvaRia.LocalCache.Common.Events.Auth
{
    /// <summary>
    /// Raised when the cache has logged in (new tokens stored).
    /// </summary>
    public class AuthenticationSuccessEvent : AuthenticationEvent
    {
        public AuthenticationSuccessEvent() : base(EventIds.AuthenticationSuccess)
        {
        }
    }
}
