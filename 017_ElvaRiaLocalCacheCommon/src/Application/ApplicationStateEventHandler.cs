/*
 * Synchronous and Task-returning handler signatures for application state events, both receiving
 * the sender and ApplicationStateEventArgs.
 */
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Application
{
    public delegate void ApplicationStateEventHandler(object sender, ApplicationStateEventArgs eventArgs);
    public delegate Task ApplicationStateEventHandlerAsync(object sender, ApplicationStateEventArgs eventArgs);
}
