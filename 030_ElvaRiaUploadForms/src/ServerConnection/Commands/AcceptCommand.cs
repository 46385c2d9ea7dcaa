using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// OK of the dialog: once the checks have finished, saves what changed (if every model is
    /// valid) and closes the dialog.
    /// </summary>
    internal class AcceptCommand : CommandBase
    {
        private Action closeAction;

        public AcceptCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        /// <summary>
        /// The action that closes the dialog once the command has run.
        /// </summary>
        public void RegisterCloseAction(Action action)
        {
            closeAction = action;
        }

        /// <summary>
        /// Runs when no check is running and there is either nothing to save or everything to save
        /// is valid.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            var monitor = GetMonitor();
            if (monitor == null)
                return true;
            return monitor.DoOperationsFinish() && (monitor.AreModelsSynchronized() || monitor.AreModelsReady());
        }

        public override void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            var monitor = GetMonitor();
            if (monitor != null && !monitor.AreModelsSynchronized())
                Save(monitor);
            if (closeAction != null)
                closeAction();
        }
    }
}
