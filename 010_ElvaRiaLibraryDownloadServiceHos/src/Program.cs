using System;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Start of the Push-To download service: builds the containers, hosts the general service and
    /// runs until its standard input closes (or a line is entered).
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            HostServiceProvider.CustomerGuid = new Guid(Properties.Settings.Default.CustomerGuid);
            HostServiceProvider.CountryCode = Properties.Settings.Default.CountryCode;

            var basic = HostServiceProvider.CreateBasicServices(null);
            using (var host = new DownloadServiceLocalHostManager(basic))
            {
                host.StartHosting();
                Console.WriteLine("ElvaRia Download Service Host started ({0}); it stops when its input closes.", host.ServerUri);
                Console.ReadLine();
            }
            ((IDisposable)basic).Dispose();
        }
    }
}
