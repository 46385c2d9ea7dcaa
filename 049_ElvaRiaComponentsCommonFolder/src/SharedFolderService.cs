/*
 * Sends a "package added" notice to the RemoteService that another process publishes at a fixed
 * IPC address. AddCLK passes the folder's Name and only the file-name part of BaseUrl, so the
 * package should be loaded or saved first. Failures are traced and swallowed, so callers continue
 * when no listener is running.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.Remoting;

namespace ElvaRia.Components.CommonFolder
{
    public class SharedFolderService
    {
        private SharedFolderService()
        {
            
        }

        static SharedFolderService()
        {
            
        }

        public static void AddCLK(IFolder folder , CLK clk)
        {
            try
            {
                RemoteService rs = (RemoteService)
                    Activator.GetObject(typeof(RemoteService),
                    "ipc://ElvaRiaSharedFolder/SharedFolderService.rem");

                rs.AddCLK(folder.Name, Path.GetFileName(clk.BaseUrl));
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.ToString());
            }
        }
    }
}
