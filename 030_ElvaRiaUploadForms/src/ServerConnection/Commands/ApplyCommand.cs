using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Apply of the dialog: saves what changed, when every model is ready (valid and unsaved).
    /// </summary>
    internal class ApplyCommand : CommandBase
    {
        public ApplyCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        public override bool CanExecute(object parameter)
        {
            var monitor = GetMonitor();
            return monitor != null && monitor.AreModelsReady();
        }

        public override void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            Save(GetMonitor());
        }
    }
}
