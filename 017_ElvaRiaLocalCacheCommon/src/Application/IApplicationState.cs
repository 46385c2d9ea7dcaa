/*
 * Contract for the application lifecycle: setup flags, enabling and disabling, readiness and a
 * lifetime id, with synchronous enable and disable events and an asynchronous ready event.
 */
namespace ElvaRia.LocalCache.Common.Application
{
    public interface IApplicationState
    {
        bool RequiresSetup { get; }
        bool IsEnabled { get; }
        bool IsReady { get; }
        string ApplicationLifetimeId { get; }

        void SetupComplete();
        void SetupStart();
        bool TryEnable();
        void Disable();
        void Ready();

        event ApplicationStateEventHandler OnEnable;
        event ApplicationStateEventHandler OnDisable;
        event ApplicationStateEventHandlerAsync OnReadyAsync;
    }
}
