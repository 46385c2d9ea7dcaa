/*
 * Says whether an SSO URL exists and holds it.
 */
namespace ElvaRia.Library.Api.Client
{
    public class SsoUrlDetails
    {
        #region Public Properties

        public bool HasSsoUrl { get; set; }
        public string SsoUrl { get; set; }
        #endregion Public Properties
    }
}
