/*
 * Builds the local content manager by wrapping the given service provider and setting its binary
 * directory path before returning it through the interface.
 */
using System;
using ElvaRia.Workspace.Components.Controllers;

namespace ElvaRia.Workspace.Components
{
    
    public static class WorkspaceContentManagerFactory
    {
        public static IWorkspaceContentManager CreateLocalManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            var ca = new WorkspaceLocalContentManager(parentProvider);
            ca.BinaryDirPath = binaryDirPath;
            return ca;
        }
    }
}
