using System;
using System.Windows.Forms;

namespace ElvaRia.Library.Components.Controls.utilities
{
    /// <summary>
    /// Runs callbacks on the UI thread of the base form.
    /// </summary>
    public static class UiInvokerExtension
    {
        /// <summary>
        /// The base form
        /// </summary>
        private static Form baseForm;

        /// <summary>
        /// Sets the base form. Until a form with a window is set, Dispatch drops the callback
        /// without running it.
        /// </summary>
        public static void SetBaseForm(Form form)
        {
            baseForm = form;
        }

        /// <summary>
        /// Calls the given callback on the base form's thread and waits for it to finish.
        /// </summary>
        public static void Dispatch(this Action callback)
        {
            Form form = baseForm;
            if (form != null && form.IsHandleCreated)
            {
                form.Invoke(callback);
            }
        }
    }
}
