namespace ElvaRia.Upload.Components.Controller.Configuration
{
    /// <summary>
    /// Represents a ElvaRia wireless server.
    /// </summary>
    public class ServerInfo
    {
        /// <summary>
        /// Gets or sets the ElvaRia Wireless server address.
        /// </summary>
        public string Address { get; set; }
    }
}
