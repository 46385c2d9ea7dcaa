using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Cancel of the dialog: closes it without saving.
    /// </summary>
    internal class CancelCommand : CommandBase
    {
        private Action closeAction;

        public CancelCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        /// <summary>
        /// The action that closes the dialog.
        /// </summary>
        public void RegisterCloseAction(Action action)
        {
            closeAction = action;
        }

        public override bool CanExecute(object parameter)
        {
            return true;
        }

        public override void Execute(object parameter)
        {
            if (closeAction != null)
                closeAction();
        }
    }
}
