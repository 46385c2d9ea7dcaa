namespace ElvaRia.LocalCache.Common.ServiceManager
{
    public interface IPlatformService
    {
        /// <summary>
        /// Run the platform-specific service
        /// </summary>
        /// <param name="args">Array of string arguments</param>
        /// <returns>Exit code for the process</returns>
        int Run(string[] args);
    }
}
