/*
 * Disposable procedure contract: Start with a parameter, Abort or Stop, with started, aborted and
 * finished events.
 */
using System;

namespace ElvaRia.Upload.Components.Controller {
    public interface IProcedureController : IDisposable {
        event EventHandler ProcedureStarted;
        event EventHandler ProcedureAborted;
        event EventHandler ProcedureFinished;

        void Start ( object parameter );
        void Abort ();
        void Stop ();
    }
}
