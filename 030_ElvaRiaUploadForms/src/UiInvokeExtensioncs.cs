using System;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms
{
    /// <summary>
    /// Provide the helpful extension on calling UI Thread.
    /// </summary>
    public static class UiInvokeExtensioncs
    {
        /// <summary>
        /// The base form
        /// </summary>
        private static Form baseForm;

        /// <summary>
        /// Sets the base form.
        /// </summary>
        /// <param name="form">The form.</param>
        public static void SetBaseForm(Form form)
        {
            // Until a form is set, Dispatch and BeginDispatch drop the callback without running
            // it.
            baseForm = form;
        }

        /// <summary>
        /// Calls the given callback and wait it to finish.
        /// </summary>
        /// <param name="callback">The callback.</param>
        public static void Dispatch(this Action callback)
        {
            if (baseForm != null)
            {
                // Invoke blocks until the callback has run on the form's thread.
                baseForm.Invoke(callback);
            }
        }

        /// <summary>
        /// Dispatches the WPF.
        /// </summary>
        /// <param name="callback">The callback.</param>
        public static void DispatchWpf(this Action callback)
        {
            if (System.Windows.Application.Current != null)
            {
                // This does not depend on the base form. Without a current WPF application the
                // callback is skipped.
                System.Windows.Application.Current.Dispatcher.Invoke(callback);
            }
        }

        /// <summary>
        /// Calls the given callback and direct return without waiting it.
        /// </summary>
        /// <param name="callback">The callback.</param>
        public static void BeginDispatch(this Action callback)
        {
            if (baseForm != null)
            {
                baseForm.BeginInvoke(callback);
            }
        }
    }
}
