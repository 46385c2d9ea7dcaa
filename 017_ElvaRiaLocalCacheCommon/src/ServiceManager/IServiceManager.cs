namespace ElvaRia.LocalCache.Common.ServiceManager
{
    public interface IServiceManager
    {
        /// <summary>
        /// Run the service in the platform-specific way
        /// </summary>
        /// <param name="service">An instance of the service object</param>
        /// <param name="args">Array of string arguments</param>
        /// <returns>Exit code for the process</returns>
        int Run(BaseService service, string[] args);

        /// <summary>
        /// The type parameter names the service to install; it must derive from BaseService.
        /// </summary>
        void Install<T>(string filePath, string[] args) where T : BaseService;

        /// <summary>
        /// The type parameter names the service to uninstall; it must derive from BaseService.
        /// </summary>
        void Uninstall<T>() where T : BaseService;
    }
}
