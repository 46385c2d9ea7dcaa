using System;

namespace ElvaRia.Upload.Accelerate.HostLogic
{
    /// <summary>
    /// Start of the COSA server: takes the machine-wide server lock, opens the local hosts and keeps
    /// them open until stdin closes (or the process is ended).
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (!HostServiceInitializer.StartInstanceAsServerService())
                return 1;
            try
            {
                HostServiceInitializer.InitializeLocalHosts(null);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 2;
            }
            Console.WriteLine("COSA server running; close stdin to stop.");
            Console.In.ReadToEnd();
            // The hosts sit in the server's service container, which disposes (closes) them.
            if (Services.ServerServiceProvider.Services != null)
                Services.ServerServiceProvider.Services.Dispose();
            return 0;
        }
    }
}
