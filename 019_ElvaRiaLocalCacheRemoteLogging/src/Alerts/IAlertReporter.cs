/*
 * Declares the three alert calls, each taking a key, target and description and completing with a
 * bool.
 */
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.RemoteLogging.Alerts
{
    public interface IAlertReporter
    {
        Task<bool> ReportError(string key, string target, string description);
        Task<bool> ReportWarning(string key, string target, string description);
        Task<bool> ReportAlertResolved(string key, string target, string description);
    }
}
