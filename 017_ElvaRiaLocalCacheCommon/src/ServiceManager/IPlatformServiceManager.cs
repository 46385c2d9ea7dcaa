/*
 * Contract for installing the service from a file path with arguments, and for uninstalling it.
 */
using System;

namespace ElvaRia.LocalCache.Common.ServiceManager
{
    public interface IPlatformServiceManager
    {
        void Install(String filePath, string[] args);

        void Uninstall();
    }
}
