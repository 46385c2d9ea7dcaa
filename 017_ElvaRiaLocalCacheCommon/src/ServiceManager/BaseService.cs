namespace ElvaRia.LocalCache.Common.ServiceManager
{
    /// <summary>
    /// Base of the services an IServiceManager runs, installs and uninstalls.
    /// </summary>
    public abstract class BaseService
    {
    }
}
