namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Both return types carry XmlSerializer attributes, so results can go through
    /// XmlFormatter.Save and Load.
    /// </summary>
    public interface IOnlineInfoManager
    {
        /// <summary>
        /// Gets the sso url
        /// </summary>
        /// <returns></returns>
        SsoUrl GetSsoUrl();

        /// <summary>
        /// Gets url and source of the record given, and the url and source would be saved into cache.
        /// </summary>
        /// <param name="trackingCode">Represents the record</param>
        /// <returns></returns>
        OnlineUrl GetOnlineUrl(string trackingCode);
    }
}
